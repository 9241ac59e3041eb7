Option Strict Off
Option Explicit On 

Imports System.Net
Imports System.IO
Imports System.Text
Imports BurtonSoftware.ThemeKit
Imports System.Security.Cryptography
Imports Microsoft.Win32
Imports ICSharpCode.SharpZipLib.Zip
''' <summary>
''' Checks a web location for a newer package, downloads it, decrypts it when configured to, unzips
''' it, copies the result into place and restarts the main program. On load, CheckForUpdate reads
''' the URL, password and dates from the registry, asks the server for the file's Last-Modified date
''' and compares it with the stored one. A newer file is fetched into a temp file by a chain of
''' asynchronous reads, and the last read hands ContinueInstall back to the UI thread.
''' ContinueInstall extracts into a fresh temp folder, moves the files into the install path and
''' then the startup folder, launches VirtualDesk.exe and records the new date before exiting. The
''' fields carry registry values and download state between these steps.
''' </summary>
Public Class frmLiveUpdate
    Inherits ThemeForm

    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call

    End Sub

#Region "Variable Declared"
    Private _oWebClient As WebClient
    Private _oStream As Stream
    Private _oFile As FileStream

    ''' <summary>
    ''' Holds 8192 bytes and is reused by every asynchronous read; only one read is pending at a
    ''' time because the next BeginRead is issued after the previous chunk is written.
    ''' </summary>
    Private _DataBuffer() As Byte = New Byte(8191) {}
    ''' <summary>
    ''' Running count of downloaded bytes, reset in DoDownload and passed to DisplayBar after each
    ''' chunk.
    ''' </summary>
    Private _iTotalBytes As Integer
    Private _iContentLength As Long
    Private Const sRegKey As String = "SOFTWARE\DRARONEX"
    ''' <summary>
    ''' Server Last-Modified value; compared with _dLastUpdateDate and later saved by WriteRegistry
    ''' so the next check finds them equal.
    ''' </summary>
    Private _dLastMod As Date
    Private _sEncryptedFile As String
    Private _sDownloadUrl As String
    Private _dLastUpdateDate As Date
    Private _sInstallPath As String
    Private _sPassword As String
    ''' <summary>
    ''' Registry flag; only the string "0" skips decryption, and a missing value defaults to 1.
    ''' </summary>
    Private _sEncrypted As String
#End Region


    ''' <summary>
    ''' Kills the first running process whose name matches exactly, using the default binary
    ''' comparison, and returns True; returns False when none matches. Process names carry no
    ''' ".exe".
    ''' </summary>
    Public Function KillProcess(ByRef strProcessToKill As String) As Boolean
        ' Dimension a variable to hold all running processes.
        Dim arrProcesses() As Diagnostics.Process
        ' And another to hold the index of an individual process.
        Dim i As Integer

        ' Get the array of running processes.
        arrProcesses = Diagnostics.Process.GetProcesses
        ' For each process in the process array...
        For i = 0 To arrProcesses.GetUpperBound(0)
            If arrProcesses(i).ProcessName = strProcessToKill Then
                arrProcesses(i).Kill()
                Return True
            End If
        Next i

        Return False
    End Function


    Private Sub CheckForUpdate()
        ReadRegistry()

        Dim httpReq As HttpWebRequest
        Dim httpRes As HttpWebResponse

        ' A missing key or value leaves the URL as Nothing, which VB treats as equal to "", so the
        ' check stops here.
        If _sDownloadUrl = "" Then
            Exit Sub
        End If
        Try
            ' Update repaints the form between the blocking network steps so the window does not
            ' appear frozen.
            Update()
            httpReq = HttpWebRequest.Create(_sDownloadUrl)
            Update()
            httpRes = httpReq.GetResponse
            Update()
            ' Headers such as ContentLength and LastModified are read after Close from the
            ' response object already received.
            httpRes.Close()

        Catch ex As Exception
            MsgBox(ex.Message)
            Application.Exit()
            Exit Sub
        End Try
        _iContentLength = httpRes.ContentLength

        ' The bar works in kilobytes, e.g. 5,000,000 bytes gives a maximum of 4882, matching the
        ' byteCount \ 1024 used in DisplayBar.
        ProgressBar1.Maximum = _iContentLength \ 1024

        _dLastMod = httpRes.LastModified

        ' ReadRegistry defaults a missing LastUpdateDate to Now, so a first run almost certainly
        ' sees a difference and offers the update.
        If _dLastMod = _dLastUpdateDate Then
            Application.Exit()
        Else
            If MessageBox.Show("New update is available. Do you whant Install", "Virutal Desk", MessageBoxButtons.YesNo, MessageBoxIcon.Information) = DialogResult.Yes Then
                DoDownload()
            Else
                Application.Exit()
            End If
        End If

        btnInstall.Enabled = True
    End Sub


    Private Sub DoDownload()
        If _dLastMod = _dLastUpdateDate Then
            If MsgBox("No new update is available at this time.  Resinstall current version?", MsgBoxStyle.YesNo, "Live Update") = MsgBoxResult.No Then Exit Sub
        End If
        ' If a VirtualDesk process is found and killed, the user is told and the method returns
        ' without downloading; the download starts only when no such process is running.
        If MessageBox.Show("Close Virtual Desk Application Before Press OK.", "Virtual Desk", MessageBoxButtons.OK) = DialogResult.OK Then
            If KillProcess("VirtualDesk") = True Then
                MessageBox.Show("Close Virtual Desk Application. Before Press OK", "Virtual Desk", MessageBoxButtons.OK)
                Exit Sub
            End If
        End If
        btnInstall.Enabled = False
        _iTotalBytes = 0

        Label1.Text = "Downloading..."

        ' GetTempFileName creates an empty file, which Download then overwrites with
        ' FileMode.Create.
        _sEncryptedFile = Path.GetTempFileName()
        ' Returns at once; the transfer continues in AsynDownload and ContinueInstall runs when it
        ' ends.
        Download(_sDownloadUrl, _sEncryptedFile)
    End Sub


    Private Sub btnCheckUpdate_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCheckUpdate.Click
    End Sub


    Private Sub btnInstall_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnInstall.Click
    End Sub

    ''' <summary>
    ''' Runs on the UI thread through Invoke once the download has finished, so it may touch the
    ''' controls directly.
    ''' </summary>
    Public Sub ContinueInstall()
        Dim sDecryptedFile As String
        Dim sTempFolder As String

        If _sEncrypted = "0" Then
            sDecryptedFile = _sEncryptedFile
        Else
            sDecryptedFile = Path.GetTempFileName()

            Label1.Text = "Decrypting..."
            Application.DoEvents()

            ' Errors inside DecryptFile are shown and swallowed, so the steps below still run on
            ' whatever output was written.
            DecryptFile(_sPassword, _sEncryptedFile, sDecryptedFile)
        End If

        sTempFolder = Path.GetTempFileName()

        ' Strips the ".tmp" extension to form a folder name, e.g. "tmp1A2B.tmp" becomes "tmp1A2B";
        ' the empty temp file itself stays behind.
        sTempFolder = sTempFolder.Substring(0, sTempFolder.Length - 4)

        If Directory.Exists(sTempFolder) Then
            Directory.Delete(sTempFolder, True)
            Directory.CreateDirectory(sTempFolder)
        Else
            Directory.CreateDirectory(sTempFolder)
        End If

        Label1.Text = "Decompressing files..."
        Unzip(sDecryptedFile, sTempFolder)

        Try
            ' MoveFiles copies files but moves subfolders, so the second call carries the
            ' subfolders onward from the install path into the startup folder.
            MoveFiles(sTempFolder, _sInstallPath)
            MoveFiles(_sInstallPath, Application.StartupPath)
            Label1.Text = "Deleteing temporary files..."
            Application.DoEvents()
            Dim oStartInfo As New Diagnostics.ProcessStartInfo
            oStartInfo.UseShellExecute = False
            oStartInfo.FileName = Application.StartupPath & "\VirtualDesk.exe"
            oStartInfo.WorkingDirectory = Application.StartupPath
            oStartInfo.WindowStyle = Diagnostics.ProcessWindowStyle.Normal
            Dim oProcess As New Diagnostics.Process
            oProcess.StartInfo = oStartInfo
            ' The updated program is started before the temp files are removed; any failure here
            ' skips the cleanup and WriteRegistry.
            oProcess.Start()

            If Directory.Exists(sTempFolder) Then
                Directory.Delete(sTempFolder, True)
            End If
            If File.Exists(sDecryptedFile) Then
                File.Delete(sDecryptedFile)
            End If
            If File.Exists(_sEncryptedFile) Then
                File.Delete(_sEncryptedFile)
            End If

        Catch ex As Exception
            MsgBox(ex.Message)
            Err.Clear()
            Application.Exit()
            Exit Sub
        End Try

        ' Saves the date only after a successful install, so a failed install is offered again on
        ' the next check; WriteRegistry also ends the application.
        WriteRegistry()

        Label1.Text = ""
    End Sub


    Private Sub ReadRegistry()
        Dim Reg As RegistryKey

        ' Opens HKLM read-only; a missing key shows a message and requests exit, but this method
        ' still returns and CheckForUpdate continues until its empty-URL check.
        Reg = Microsoft.Win32.Registry.LocalMachine.OpenSubKey(sRegKey, False)

        If Not Reg Is Nothing Then
            _sDownloadUrl = Reg.GetValue("DownloadUrl")
            _dLastUpdateDate = Reg.GetValue("LastUpdateDate", Now)
            _sInstallPath = Reg.GetValue("InstallPath")
            ' Creates the install folder up front so the later copy into it has a target.
            If Directory.Exists(Reg.GetValue("InstallPath")) = False Then
                Directory.CreateDirectory(Reg.GetValue("InstallPath"))
            End If
            _sPassword = Reg.GetValue("Password")
            _sEncrypted = Reg.GetValue("Encrypted", 1)
            Reg.Close()
        Else
            MessageBox.Show("Invalid Update Information", "Virtual Desk (Live Update)", MessageBoxButtons.OK)
            Application.Exit()
        End If


    End Sub

    Private Sub WriteRegistry()
        Dim Reg As RegistryKey

        Reg = Microsoft.Win32.Registry.LocalMachine.OpenSubKey(sRegKey, True)

        If Not Reg Is Nothing Then
            ' Stored as text; reading it back into a Date relies on Option Strict Off conversion.
            Reg.SetValue("LastUpdateDate", _dLastMod.ToString)
            Reg.SetValue("ContentLength", _iContentLength)
            Reg.Close()
            Application.Exit()
        Else
            MessageBox.Show("Invalid Update Information", "Virtual Desk (Live Update)", MessageBoxButtons.OK)
            Application.Exit()
        End If
    End Sub


    Private Sub CreateRegistry()
    End Sub

    Private Sub Unzip(ByVal sFilePath As String, ByVal sInstallPath As String)
        If sFilePath = "" Then Exit Sub

        ' Here the maximum is in bytes, and each extracted entry's length is added only while it
        ' stays below that maximum.
        ProgressBar1.Maximum = _iContentLength

        Dim oMyZip As ZipFile = New ZipFile(sFilePath)

        For Each z As ZipEntry In oMyZip
            If Not z.IsDirectory Then
                Dim sTempFilePath As String = sInstallPath & "\" & z.Name.ToString.Replace("/", "\")

                ' Entries whose full path would land outside the target folder, such as names
                ' containing "..", are skipped.
                If Not IsInsideFolder(sInstallPath, sTempFilePath) Then Continue For

                Dim MyStream As Stream = oMyZip.GetInputStream(z)

                MakeFolders(z.Name, sInstallPath)

                Dim iLen As Long = MakeFile(MyStream, sTempFilePath)
                MyStream.Close()

                If _iContentLength > ProgressBar1.Value + iLen Then
                    ProgressBar1.Value += iLen
                End If

                Application.DoEvents()
            End If
        Next
        oMyZip.Close()

        ProgressBar1.Value = 0
    End Sub

    ''' <summary>
    ''' Creates every parent folder of a zip entry name in order, e.g. "a/b/c.txt" creates base\a
    ''' and then base\a\b; a name with no slash creates nothing.
    ''' </summary>
    Private Sub MakeFolders(ByVal sFilePath As String, ByVal sFolderPath As String)
        Dim idx As Integer = sFilePath.IndexOf("/")

        If idx = -1 Then Exit Sub

        Do While idx <> -1
            Dim sNewFolderName As String = sFilePath.Substring(0, idx)
            idx = sFilePath.IndexOf("/", idx + 1)
            Dim sFolder As String = sFolderPath & "\" & sNewFolderName.Replace("/", "\")

            If IsInsideFolder(sFolderPath, sFolder) AndAlso Directory.Exists(sFolder) = False Then
                Directory.CreateDirectory(sFolder)
            End If
        Loop
    End Sub

    Private Function IsInsideFolder(ByVal sFolderPath As String, ByVal sPath As String) As Boolean
        Try
            ' The trailing separator keeps a sibling such as "C:\xy" from matching the base
            ' "C:\x"; an invalid path throws and yields False.
            Dim sBase As String = Path.GetFullPath(sFolderPath).TrimEnd(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar) & Path.DirectorySeparatorChar
            Dim sFull As String = Path.GetFullPath(sPath)
            Return sFull.StartsWith(sBase, StringComparison.OrdinalIgnoreCase)
        Catch ex As Exception
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Copies the stream to the file in chunks of up to 2048 bytes until Read returns 0, and
    ''' returns the number of bytes written.
    ''' </summary>
    Private Function MakeFile(ByRef oStream As Stream, ByVal sTempFilePath As String) As Long
        Dim oFileStream As FileStream = File.OpenWrite(sTempFilePath)
        Dim iTotal As Long
        Dim iBufferSize As Integer = 2048
        Dim iBytes As Integer
        Dim iBuffer(iBufferSize) As Byte

        While True
            iBytes = oStream.Read(iBuffer, 0, iBufferSize)

            If iBytes > 0 Then
                oFileStream.Write(iBuffer, 0, iBytes)
                iTotal += iBytes
            Else
                Exit While
            End If
        End While
        oFileStream.Close()

        Return iTotal
    End Function

    Private Sub Download(ByVal sUrl As String, ByVal sFilePath As String)
        _oWebClient = New WebClient()
        _oStream = _oWebClient.OpenRead(sUrl)
        _oFile = New FileStream(sFilePath, FileMode.Create)
        ' The callback runs on a worker thread, so all UI work from it goes through Invoke.
        _oStream.BeginRead(_DataBuffer, 0, _DataBuffer.Length, New AsyncCallback(AddressOf AsynDownload), Nothing)

    End Sub

    Private Sub AsynDownload(ByVal ar As IAsyncResult)
        Dim bytesRead As Integer
        Try
            bytesRead = _oStream.EndRead(ar)

            ' A zero-byte read marks the end of the response: streams are closed, the bar is reset
            ' and the install continues on the UI thread.
            If bytesRead < 1 Then
                _oStream.Close()
                _oFile.Close()
                _oWebClient.Dispose()
                Invoke(New BarInvoker(AddressOf DisplayBar), New Object() {0})

                Invoke(New MethodInvoker(AddressOf ContinueInstall))
                Return
            End If

            _iTotalBytes += bytesRead
            _oFile.Write(_DataBuffer, 0, bytesRead)
            Invoke(New BarInvoker(AddressOf DisplayBar), New Object() {_iTotalBytes})
            ' Issues the next read only after this chunk is written, which keeps one read pending
            ' on the shared buffer.
            _oStream.BeginRead(_DataBuffer, 0, _DataBuffer.Length, New AsyncCallback(AddressOf AsynDownload), Nothing)

        Catch ex As Exception
            ' An error stops the chain of reads, so ContinueInstall is not reached for this
            ' download.
            MsgBox(ex.Message)
        End Try
    End Sub
    Private Delegate Sub BarInvoker(ByVal byteCount As Integer)

    Private Sub DisplayBar(ByVal byteCount As Integer)
        ' Skips the update when the kilobyte count reaches the maximum, since a value above
        ' Maximum would throw.
        If ProgressBar1.Maximum > (byteCount \ 1024) Then ProgressBar1.Value = (byteCount \ 1024)
    End Sub

    Private Sub DecryptFile(ByVal sPassword As String, ByVal sOldFilePath As String, ByVal sNewFilePath As String)
        Try
            Dim RijndaelCSP As New RijndaelManaged()
            Dim Key() As Byte
            Dim IV() As Byte

            ' Pads or cuts the password to 8 characters and encodes them as UTF-16, giving 16
            ' bytes (a 128-bit key); "abc" becomes "abc*****". The same bytes serve as IV,
            ' matching the 16-byte block size.
            Key = New UnicodeEncoding().GetBytes(sPassword.PadRight(8, "*").Substring(0, 8))
            IV = Key

            Dim fsInput As New FileStream(sOldFilePath, FileMode.Open)

            Dim fsDecrypted As New FileStream(sNewFilePath, FileMode.Create)

            Dim cryptoStream As New CryptoStream(fsInput, _
              RijndaelCSP.CreateDecryptor(Key, IV), _
              CryptoStreamMode.Read)

            ' Reads one decrypted byte at a time until ReadByte returns -1 at end of stream.
            While True
                Dim data As Integer = cryptoStream.ReadByte

                If data = -1 Then
                    Exit While
                End If

                fsDecrypted.WriteByte(CType(data, Byte))
            End While

            ' Close the streams.
            fsDecrypted.Close()
            cryptoStream.Close()
            fsInput.Close()
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Sub


    Private Sub MoveFiles(ByVal sSourcePath As String, ByVal sDestinationPath As String)
        ProgressBar1.Value = 0

        If Directory.Exists(sDestinationPath) = False Then
            Directory.CreateDirectory(sDestinationPath)
        End If

        'Here Copy Files to desed folder
        Label1.Text = "Copying files..."
        Application.DoEvents()

        Dim sFiles() As String = Directory.GetFiles(sSourcePath)

        ProgressBar1.Maximum = sFiles.Length

        For i As Integer = 0 To sFiles.Length - 1
            ' Existing files with the same name in the destination are overwritten.
            File.Copy(sFiles(i), sDestinationPath & "\" & Path.GetFileName(sFiles(i)), True)
            ProgressBar1.Value = i
        Next

        'Here Copy Folders to desed folder
        Label1.Text = "Copying folders..."
        Application.DoEvents()

        Dim sDirectories() As String = Directory.GetDirectories(sSourcePath)

        ProgressBar1.Maximum = sDirectories.Length

        For i As Integer = 0 To sDirectories.Length - 1
            ' Keeps the leading separator, e.g. "\bin" from "C:\Temp\tmp1A2B\bin", so it can be
            ' appended straight to the destination path.
            Dim sDirectory As String = sDirectories(i).Substring(sSourcePath.Length)

            ' Directory.Move fails if the target exists, so an older copy of the folder is deleted
            ' first.
            If Directory.Exists(sDestinationPath & sDirectory) Then
                Directory.Delete(sDestinationPath & sDirectory, True)
            End If

            Directory.Move(sDirectories(i), sDestinationPath & sDirectory)

            ProgressBar1.Value = i
        Next

        ProgressBar1.Value = 0
    End Sub


    Private Sub frmLiveUpdate_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        CheckForUpdate()
    End Sub

    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click
        Me.Close()
    End Sub
End Class
