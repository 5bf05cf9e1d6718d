Imports System.ComponentModel
Imports System.IO
Imports System.Net
Imports System.Web.Script.Serialization

Public Class frmMain

    Private Const K_PARTIAL As String = ".partial"

    Private K_CRLF As String = vbCrLf

    Private mobjDati As New clsDati
    Private mlngTotByte As Long = 0
    Private mstrFile As String = ""
    Private mstrParz As String = ""

    Public Const INI_FILE As String = "Ec-Menu"
    Public Const INI_OPTS As String = "Options"
    Dim Type As String = ""
    Dim Address As String = "203.0.113.1"
    Dim Port As Integer = 8080
    Dim Login As String = ""
    Dim Password As String = ""
    Dim NeedCredentials As Boolean = False

    Private WithEvents mclsWeb As New System.Net.WebClient
    Private WithEvents mprcNew As System.Diagnostics.Process = Nothing

    Private servicesBaseURL As String = "https://services.example/"

    Private Declare Ansi Function GetPrivateProfileString Lib "kernel32" Alias "GetPrivateProfileStringA" (ByVal lpApplicationName As String, ByVal lpKeyName As String, ByVal lpDefault As String, ByVal lpReturnedString As String, ByVal nSize As Integer, ByVal lpFileName As String) As Integer

    Public Sub New()
        InitializeComponent()
        ' Adds TLS 1.2 to whatever protocols are already enabled process-wide, before any download
        ' in this form runs.
        ServicePointManager.SecurityProtocol = ServicePointManager.SecurityProtocol Or SecurityProtocolType.Tls12
    End Sub

    Private Sub Me_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load

        ' Starts at 0; only a finished installer run that ends with code 0 or 3010 overwrites it.
        Environment.ExitCode = 0

        Dim sTmp As String
        Dim nRetVal As Integer

        ' GetPrivateProfileString fills this 16384-space buffer and returns the number of
        ' characters copied, so the value is cut to that length; a missing or empty key returns 0
        ' and the default URL stays.
        sTmp = New String(" "c, 16384)
        nRetVal = GetPrivateProfileString(INI_OPTS, "ServicesURL", "", sTmp, sTmp.Length, Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) & "\Valvano\" & INI_FILE & ".ini")
        If nRetVal > 0 Then
            servicesBaseURL = sTmp.Substring(0, nRetVal)
        End If
        ' Runs synchronously while the form loads, so by the time Shown fires mobjDati already
        ' holds the manifest and its version check.
        DownJson()
    End Sub

    ''' <summary>
    ''' Chooses one of three paths. If the manifest failed, it closes. If both installed libraries
    ''' are current, it goes straight to Success. Otherwise it starts the setup download.
    ''' </summary>
    Private Sub Me_Shown(sender As Object, e As EventArgs) Handles MyBase.Shown
        If mobjDati.Success Then
            If mobjDati.Updated Then
                Success()
            Else
                DownSetup()
            End If
        Else
            CloseMe()
        End If
    End Sub

    ''' <summary>
    ''' Joins the message of every exception down the InnerException chain. For example, prefix
    ''' "Download error:" with outer "A" and inner "B" gives "Download error:", "- A", "- B" on
    ''' three lines.
    ''' </summary>
    Private Sub ExcpMsg(ByVal vstrPrefx As String, ByVal vobjEx As Exception)

        Dim strMsg As String
        Dim objEx As Exception

        strMsg = vstrPrefx
        objEx = vobjEx
        Do While Not (objEx Is Nothing)
            strMsg &= K_CRLF & "- " & objEx.Message
            objEx = objEx.InnerException
        Loop
        ErrMsg(strMsg)
    End Sub

    Private Sub ErrMsg(ByVal vstrMsg As String)
        Dim strTitolo As String = My.Application.Info.Title
        MessageBox.Show(vstrMsg, strTitolo, MessageBoxButtons.OK, MessageBoxIcon.Error)
    End Sub

    ''' <summary>
    ''' Builds the proxy for mclsWeb from the ini settings. "N" leaves it Nothing, so no proxy is
    ''' used. "A" or an absent setting uses the system proxy with default credentials. Any other
    ''' value builds a fixed proxy from the address and port. If any read throws, for example a
    ''' non-numeric port in CInt, it also returns Nothing.
    ''' </summary>
    Public Function GetProxy() As IWebProxy

        Dim objProxy As IWebProxy = Nothing

        Dim bOk As Boolean = True
        Try
            Type = IniGet(INI_FILE, INI_OPTS, "UpdProxy", "A")
            Address = IniGet(INI_FILE, INI_OPTS, "UpdProxyIP", Address)
            Port = CInt(IniGet(INI_FILE, INI_OPTS, "UpdProxyPort", Port.ToString))
            Login = IniGet(INI_FILE, INI_OPTS, "UpdProxyLogin", "")
            Password = IniGet(INI_FILE, INI_OPTS, "UpdProxyPW", "")
            ' A login of only spaces counts as no credentials.
            NeedCredentials = (Login.Trim.Length > 0)
        Catch ex As Exception
            bOk = False
        End Try

        If bOk Then
            Select Case Type
                Case "N"
                Case "A"
                    objProxy = System.Net.WebRequest.GetSystemWebProxy()
                    objProxy.Credentials = System.Net.CredentialCache.DefaultNetworkCredentials
                    If NeedCredentials Then
                        ' Explicit login and password replace the default credentials set just
                        ' above.
                        objProxy.Credentials = New System.Net.NetworkCredential(Login, Password)
                    End If
                Case Else
                    objProxy = New WebProxy(Address, Port)
                    If NeedCredentials Then
                        objProxy.Credentials = New System.Net.NetworkCredential(Login, Password)
                    End If
            End Select
        End If
        Return objProxy
    End Function

    ''' <summary>
    ''' Adds ".INI" when the name has no extension. A bare name is looked up under AppData, then the
    ''' common application data folder, then the common program files folder, and last by the plain
    ''' name. For example, "Ec-Menu" becomes "Ec-Menu.INI" and stops at the first location that
    ''' returns a non-empty value.
    ''' </summary>
    Public Function IniGet(vstrFile As String, vstrSezione As String, vstrItem As String, Optional vstrDefault As String = "") As String
        Dim sTmp, sFile As String
        Dim nChars As Integer

        sFile = vstrFile
        If Path.GetExtension(sFile) = "" Then
            sFile = vstrFile & ".INI"
        End If
        sTmp = New String(" "c, 16384)
        If Path.GetDirectoryName(sFile) = "" Then
            nChars = GetPrivateProfileString(vstrSezione, vstrItem, "", sTmp, sTmp.Length, Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) & "\Valvano\" & sFile)
            If nChars = 0 Then
                nChars = GetPrivateProfileString(vstrSezione, vstrItem, "", sTmp, sTmp.Length, Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) & "\Valvano\" & sFile)
                If nChars = 0 Then
                    nChars = GetPrivateProfileString(vstrSezione, vstrItem, "", sTmp, sTmp.Length, GetCommonProgramFilesX86Folder() & "\Valvano\" & sFile)
                    If nChars = 0 Then
                        nChars = GetPrivateProfileString(vstrSezione, vstrItem, "", sTmp, sTmp.Length, sFile)
                    End If
                End If
            End If
        Else
            nChars = GetPrivateProfileString(vstrSezione, vstrItem, "", sTmp, sTmp.Length, sFile)
        End If
        ' An empty value is treated the same as a missing one, so it falls back to the default.
        If nChars = 0 Then
            sTmp = vstrDefault
            nChars = sTmp.Length
        End If
        Return Strings.Left(sTmp, nChars)
    End Function

    ''' <summary>
    ''' Downloads the JSON manifest next to the executable, deserializes it into mobjDati and
    ''' deletes the file. It then marks Success when a setup file name is present. Updated is set
    ''' only when both installed library versions are at least the versions the manifest requires.
    ''' </summary>
    Private Sub DownJson()

        Dim strParz As String = My.Application.Info.DirectoryPath & "\EcUtlHasp.json"
        mclsWeb.Proxy = GetProxy()
        Try
            mclsWeb.DownloadFile(New Uri($"{servicesBaseURL}repository/EcUtlHasp.json"), strParz)
        Catch ex As Exception
            ExcpMsg("Download error:", ex)
        End Try
        If File.Exists(strParz) Then
            Dim strJson As String = File.ReadAllText(strParz)
            Dim serializer As New JavaScriptSerializer()
            Try
                mobjDati = serializer.Deserialize(Of clsDati)(strJson)
            Catch ex As Exception
                ExcpMsg("Reading error:", ex)
            End Try
            ' If deserialization throws, mobjDati keeps its defaults with an empty ECCmdFile, so
            ' Success stays False and Shown closes the form.
            File.Delete(strParz)
        End If

        If mobjDati.ECCmdFile.Length > 0 Then
            mobjDati.Success = True
            Dim bEcCmdInst As Boolean = False
            Dim sFile As String = Environment.GetFolderPath(Environment.SpecialFolder.System) & "\EcCmd.dll"
            If File.Exists(sFile) Then
                Dim objFvi As FileVersionInfo = Diagnostics.FileVersionInfo.GetVersionInfo(sFile)
                Dim oVer As Version = New System.Version(mobjDati.ECCmdMaj, mobjDati.ECCmdMin, mobjDati.ECCmdBld, mobjDati.ECCmdRev)
                Dim oEcCmdInst As Version = New System.Version(objFvi.FileMajorPart, objFvi.FileMinorPart, objFvi.FileBuildPart, objFvi.FilePrivatePart)
                bEcCmdInst = oEcCmdInst >= oVer
            End If
            Dim bHaspInst As Boolean = False
            Dim sHaspVFile As String = GetCommonProgramFilesX86Folder() & "\Aladdin Shared\HASP\haspvlib_93180.dll"
            If File.Exists(sHaspVFile) Then
                Dim objFvi As FileVersionInfo = Diagnostics.FileVersionInfo.GetVersionInfo(sHaspVFile)
                Dim oVer As Version = New System.Version(mobjDati.HaspVMaj, mobjDati.HaspVMin, mobjDati.HaspVBld, mobjDati.HaspVRev)
                Dim oHaspVInst As Version = New System.Version(objFvi.FileMajorPart, objFvi.FileMinorPart, objFvi.FileBuildPart, objFvi.FilePrivatePart)
                bHaspInst = oHaspVInst >= oVer
            End If
            If bEcCmdInst Then
                If bHaspInst Then
                    mobjDati.Updated = True
                End If
            End If
        End If
    End Sub

    Public Function GetCommonProgramFilesX86Folder() As String

        Dim sPathREF As String

        ' A 64-bit process reads the environment variable because SpecialFolder.CommonProgramFiles
        ' would give the 64-bit folder there. A 32-bit process already gets the x86 folder.
        If Is64bitProcess() Then
            sPathREF = Environment.GetEnvironmentVariable("CommonProgramFiles(x86)")
        Else
            sPathREF = Environment.GetFolderPath(Environment.SpecialFolder.CommonProgramFiles)
        End If

        Return sPathREF

    End Function

    Public Function Is64bitProcess() As Boolean

        If IntPtr.Size = 8 Then
            Return True
        Else
            Return False
        End If

    End Function

    ''' <summary>
    ''' Ends any running EcMenu processes and ignores failures. It then starts an asynchronous
    ''' download of the setup file to a ".partial" name, so a partly received file never takes the
    ''' final name. The catch only sees errors raised while starting the download; later ones arrive
    ''' in DownloadFileCompleted.
    ''' </summary>
    Private Sub DownSetup()
        Try
            Dim ProcessList As Process() = Process.GetProcessesByName("EcMenu")
            For Each prc As Process In ProcessList
                prc.Kill()
            Next
        Catch ex As Exception
            'this is fine
        End Try
        Text = My.Application.Info.Title
        lblMain.Text = My.Application.Info.Title & " downloading." & K_CRLF & "Please wait."
        mstrFile = My.Application.Info.DirectoryPath & "\" & mobjDati.ECCmdFile
        mstrParz = mstrFile & K_PARTIAL
        Try
            mclsWeb.DownloadFileAsync(New Uri($"{servicesBaseURL}repository/" & mobjDati.ECCmdFile), mstrParz)
        Catch ex As Exception
            ExcpMsg("Setup Download error:", ex)
        End Try
        lblStatus.Text = ""
        prgStatus.Style = ProgressBarStyle.Continuous
        prgStatus.Value = 0
        staMain.Visible = True
    End Sub

    ''' <summary>
    ''' TotalBytesToReceive is kept for the size check on completion. It is -1 when the server sends
    ''' no length, and that then fails the check.
    ''' </summary>
    Private Sub clsWeb_DownloadProgressChanged(sender As Object, e As DownloadProgressChangedEventArgs) Handles mclsWeb.DownloadProgressChanged
        If Not Me.IsDisposed Then
            mlngTotByte = e.TotalBytesToReceive
            lblStatus.Text = e.ProgressPercentage.ToString & " %"
            prgStatus.Value = e.ProgressPercentage
        End If
    End Sub

    ''' <summary>
    ''' Validates the downloaded file before it replaces the target. Its file version must have a
    ''' major part of at least 1, and its length must equal the announced total. The file is then
    ''' renamed into place and run; on any failure the partial file is removed and the form closes.
    ''' </summary>
    Private Sub clsWeb_DownloadFileCompleted(sender As Object, e As AsyncCompletedEventArgs) Handles mclsWeb.DownloadFileCompleted
        Dim bOk As Boolean = False
        lblStatus.Text = ""
        prgStatus.Value = 0
        staMain.Visible = False
        ' A cancelled download, for example one cancelled from Closing, has no Error, so the
        ' message shows only the prefix.
        If Not e.Error Is Nothing OrElse e.Cancelled Then
            ExcpMsg("Setup Download completed error:", e.Error)
            If File.Exists(mstrParz) Then
                File.Delete(mstrParz)
            End If
        Else
            If File.Exists(mstrParz) Then
                Dim objInfo As New IO.FileInfo(mstrParz)
                Dim objFvi As FileVersionInfo = FileVersionInfo.GetVersionInfo(mstrParz)
                If objFvi.FileMajorPart < 1 OrElse mlngTotByte <> objInfo.Length Then
                    ErrMsg("Setup Download size error.")
                    File.Delete(mstrParz)
                Else
                    Try
                        File.Delete(mstrFile)
                    Catch ex As Exception
                        'this is fine
                    End Try
                    ' The rename is tried up to five times with a one-second sleep between tries.
                    ' For example, with nAttesa 0 to 3 each failure waits, and the failure at 4
                    ' reports the error and deletes the partial file.
                    Dim nAttesa As Integer = 0
                    Do
                        Try
                            File.Move(mstrParz, mstrFile)
                            bOk = True
                            Exit Do
                        Catch ex As Exception
                            If nAttesa > 3 Then
                                ExcpMsg("Setup Download rename error:", ex)
                                File.Delete(mstrParz)
                                Exit Do
                            End If
                            nAttesa += 1
                            System.Threading.Thread.Sleep(1000)
                        End Try
                    Loop
                End If
            End If
        End If
        If bOk Then
            RunProcess(mstrFile)
        Else
            CloseMe()
        End If
    End Sub

    ''' <summary>
    ''' Starts the installer with "-quiet" and switches the progress bar to marquee.
    ''' EnableRaisingEvents must be set so that mprcNew_Exited fires when it ends.
    ''' </summary>
    Private Function RunProcess(ByVal vstrFileName As String) As Boolean
        RunProcess = False
        lblMain.Text = My.Application.Info.Title & " installing." & K_CRLF & "Please wait."
        mprcNew = System.Diagnostics.Process.Start(vstrFileName, "-quiet")
        If Not mprcNew Is Nothing Then
            mprcNew.EnableRaisingEvents = True
            staMain.Visible = True
            prgStatus.Style = ProgressBarStyle.Marquee
            RunProcess = True
        End If

    End Function

    ''' <summary>
    ''' May arrive on a worker thread, which is why CloseMe checks InvokeRequired. Exit codes 0 and
    ''' 3010 become the process exit code and run Success; every other code just closes.
    ''' </summary>
    Private Sub mprcNew_Exited(ByVal sender As Object, ByVal e As System.EventArgs) Handles mprcNew.Exited

        Select Case mprcNew.ExitCode
            Case 0
                'this is fine
                Environment.ExitCode = mprcNew.ExitCode
                Success()
                Exit Sub
            Case 3010
                'this is fine
                Environment.ExitCode = mprcNew.ExitCode
                Success()
                Exit Sub
            Case -2147213312
                CloseMe()
                Exit Sub
            Case Else
                CloseMe()
                Exit Sub
        End Select


    End Sub

    ''' <summary>
    ''' Copies this running executable into the shared program files subfolder, overwriting any
    ''' earlier copy, then closes.
    ''' </summary>
    Private Sub Success()
        Directory.CreateDirectory(GetCommonProgramFilesX86Folder() & "\Valvano")
        File.Copy(My.Application.Info.DirectoryPath & "\" & My.Application.Info.AssemblyName & ".exe", GetCommonProgramFilesX86Folder() & "\Valvano\EcUtlHasp.exe", True)
        CloseMe()
    End Sub

    ''' <summary>
    ''' Marshals the close onto the UI thread when called from another thread, such as from the
    ''' process Exited event.
    ''' </summary>
    Private Sub CloseMe()
        If Me.InvokeRequired Then
            Dim d As New MethodInvoker(AddressOf Me.CloseMe)
            Me.Invoke(d)
        Else
            Me.Close()
        End If
    End Sub

    ''' <summary>
    ''' Cancels a running download and kills an installer still running, so neither outlives the
    ''' form.
    ''' </summary>
    Private Sub frmMain_Closing(sender As Object, e As CancelEventArgs) Handles MyBase.Closing

        If mclsWeb.IsBusy Then
            mclsWeb.CancelAsync()
        End If
        If Not mprcNew Is Nothing Then
            If Not mprcNew.HasExited() Then
                mprcNew.Kill()
            End If
        End If

    End Sub

End Class

''' <summary>
''' Holds the manifest fields: the setup file name and the minimum four-part versions of the two
''' checked libraries. Updated and Success are set by DownJson after deserialization.
''' </summary>
Public Class clsDati
    Public Property ECCmdFile As String = ""
    Public Property ECCmdMaj As Integer = 0
    Public Property ECCmdMin As Integer = 0
    Public Property ECCmdBld As Integer = 0
    Public Property ECCmdRev As Integer = 0
    Public Property HaspVMaj As Integer = 0
    Public Property HaspVMin As Integer = 0
    Public Property HaspVBld As Integer = 0
    Public Property HaspVRev As Integer = 0
    Public Property Updated As Boolean = False
    Public Property Success As Boolean = False
End Class
