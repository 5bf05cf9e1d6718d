' Runs EcUtlHasp as its users do (mono, MONO_IOMAP=all, on the X display), each case in a
' folder of its own, against the stand-ins of stubs/. The System folder's EcCmd.dll is one
' file for all cases: it is put back as it was after each.
Public Class UpdaterTests
    Implements IDisposable

    Private Const SYSTEM_ECCMD As String = "/EcCmd.dll"
    Private Shared ReadOnly Config As String = Path.GetFileName(Path.GetFullPath(Path.Combine(AppContext.BaseDirectory, "..")))
    ''' <summary>
    ''' Four levels up from tests/bin/X/net48/ (net48, X, bin, tests) is the folder that holds src,
    ''' stubs and tests.
    ''' </summary>
    Private Shared ReadOnly Root As String = Path.GetFullPath(Path.Combine(AppContext.BaseDirectory, "..", "..", "..", ".."))
    Private Shared ReadOnly Repository As String = Path.Combine(Root, "stubs", "Services")
    Private Shared ReadOnly Setup As String = Path.Combine(Repository, "repository", "EcCmdSetup.exe")

    ''' <summary>
    ''' Field initializers run before the constructor body, so this captures the shared EcCmd.dll
    ''' before New deletes it; Nothing means there was none, and Dispose then leaves none.
    ''' </summary>
    Private ReadOnly mbytSaved As Byte() = If(File.Exists(SYSTEM_ECCMD), File.ReadAllBytes(SYSTEM_ECCMD), Nothing)
    ''' <summary>
    ''' Each test instance gets a fresh temporary folder, used as HOME in Run and holding app and
    ''' cpf, so cases share nothing but SYSTEM_ECCMD.
    ''' </summary>
    Private ReadOnly mstrCase As String = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N"))).FullName
    Private ReadOnly mstrApp As String = Path.Combine(mstrCase, "app")
    ''' <summary>
    ''' Run passes this folder as CommonProgramFiles(x86), so the setup's haspvlib copy and the
    ''' program's self-copy both land under it.
    ''' </summary>
    Private ReadOnly mstrCpf As String = Path.Combine(mstrCase, "cpf")
    Private ReadOnly mstrHasp As String = Path.Combine(mstrCpf, "Aladdin Shared", "HASP", "haspvlib_93180.dll")
    ''' <summary>
    ''' Whether this file exists is how the cases tell that the program got through to the end.
    ''' </summary>
    Private ReadOnly mstrSelfCopy As String = Path.Combine(mstrCpf, "Valvano", "EcUtlHasp.exe")
    Private mobjServices As Process
    ''' <summary>
    ''' An empty string means no box was seen; Run sets it once, from the first box only.
    ''' </summary>
    Private mstrMessage As String = ""

    Public Sub New()
        Directory.CreateDirectory(mstrApp)
        ' The built program is run from its own copy, so downloaded and partial files land in
        ' mstrApp and can be checked per case.
        For Each strFile As String In Directory.GetFiles(Path.Combine(Root, "src", "bin", Config, "net48"))
            File.Copy(strFile, Path.Combine(mstrApp, Path.GetFileName(strFile)))
        Next
        ' Each case starts with no System EcCmd.dll, unless it calls Install.
        File.Delete(SYSTEM_ECCMD)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        If mobjServices IsNot Nothing Then mobjServices.Kill()
        File.Delete(SYSTEM_ECCMD)
        If mbytSaved IsNot Nothing Then File.WriteAllBytes(SYSTEM_ECCMD, mbytSaved)
        Directory.Delete(mstrCase, True)
    End Sub

    <Fact>
    Public Sub Start_NoService_ShowsDownloadErrorAndClosesWithoutSelfCopy()
        ' Nothing is expected to answer on port 1, so the connection fails.
        Run("http://127.0.0.1:1/")
        Assert.Equal("Download error:", mstrMessage)
        Assert.False(File.Exists(mstrSelfCopy))
    End Sub

    <Fact>
    Public Sub Check_UpToDate_CopiesItselfWithoutSetup()
        Install(Setup)
        Assert.Equal(0, Run($"http://127.0.0.1:{Services(Repository)}/"))
        Assert.True(File.Exists(mstrSelfCopy))
        Assert.False(File.Exists(Path.Combine(mstrApp, "EcCmdSetup.exe")))
    End Sub

    <Fact>
    Public Sub Check_OlderEcCmd_FetchesSetup()
        ' Installs a file other than the served setup as EcCmd, and the program is expected to
        ' fetch the setup.
        Install(Path.Combine(mstrApp, "EcUtlHasp.exe"))
        Run($"http://127.0.0.1:{Services(Repository)}/")
        Assert.True(File.Exists(Path.Combine(mstrApp, "EcCmdSetup.exe")))
    End Sub

    <Fact>
    Public Sub Update_EndsEcMenuInstallsSetupAndCopiesItself()
        ' A copy of sleep named EcMenu stands for a running menu; it sleeps 60 seconds, so exiting
        ' within 5 shows the program ended it.
        File.Copy("/bin/sleep", Path.Combine(mstrCase, "EcMenu"))
        Dim objMenu As Process = Start(Path.Combine(mstrCase, "EcMenu"), "60")
        Assert.Equal(0, Run($"http://127.0.0.1:{Services(Repository)}/"))
        Assert.True(objMenu.WaitForExit(5000))
        Assert.Equal(File.ReadAllBytes(Setup), File.ReadAllBytes(SYSTEM_ECCMD))
        Assert.True(File.Exists(mstrHasp))
        Assert.False(File.Exists(Path.Combine(mstrApp, "EcCmdSetup.exe.partial")))
        Assert.True(File.Exists(mstrSelfCopy))
    End Sub

    <Fact>
    Public Sub Update_FailingSetup_ClosesWithoutSelfCopy()
        Directory.CreateDirectory(mstrCpf)
        ' A plain file named Aladdin Shared makes the setup's CreateDirectory throw, so the setup
        ' exits with 1.
        File.WriteAllText(Path.Combine(mstrCpf, "Aladdin Shared"), "")
        Run($"http://127.0.0.1:{Services(Repository)}/")
        Assert.True(File.Exists(Path.Combine(mstrApp, "EcCmdSetup.exe")))
        Assert.False(File.Exists(mstrSelfCopy))
    End Sub

    <Theory>
    <InlineData("secret", "")>
    <InlineData("wrong", "Download error:")>
    Public Sub Settings_ProxyFromCommonIni_UsesItsLogin(strPassword As String, strMessage As String)
        Install(Setup)
        Dim intPort As Integer = Services(Repository, "user", "secret")
        ' services.example is not served here, so the download only works through this proxy, read
        ' from the shared Ec-Menu.INI; the wrong password gets 407.
        Ini(Path.Combine(mstrCpf, "Valvano", "Ec-Menu.INI"), "UpdProxy=M", "UpdProxyIP=127.0.0.1", "UpdProxyPort=" & intPort, "UpdProxyLogin=user", "UpdProxyPW=" & strPassword)
        Run("http://services.example/")
        Assert.Equal(strMessage, mstrMessage)
        ' The self-copy must exist exactly when no box is expected.
        Assert.Equal(strMessage = "", File.Exists(mstrSelfCopy))
    End Sub

    <Theory>
    <InlineData("EcUtlHasp.json", "not json", "Reading error:")>
    <InlineData("EcCmdSetup.exe", "no version", "Setup Download size error.")>
    Public Sub Errors_BadDownload_ShowsBoxAndClosesWithoutSelfCopy(strFile As String, strText As String, strMessage As String)
        Dim strFolder As String = Path.Combine(mstrCase, "services")
        Directory.CreateDirectory(Path.Combine(strFolder, "repository"))
        File.Copy(Path.Combine(Repository, "repository", "EcUtlHasp.json"), Path.Combine(strFolder, "repository", "EcUtlHasp.json"))
        ' The other file is missing, so it answers 404; the case's own file has the given bad
        ' content.
        File.WriteAllText(Path.Combine(strFolder, "repository", strFile), strText)
        Run($"http://127.0.0.1:{Services(strFolder)}/")
        Assert.Equal(strMessage, mstrMessage)
        Assert.Empty(Directory.GetFiles(mstrApp, "*.partial"))
        Assert.False(File.Exists(mstrSelfCopy))
    End Sub

    Private Sub Install(strEcCmd As String)
        File.Copy(strEcCmd, SYSTEM_ECCMD)
        Directory.CreateDirectory(Path.GetDirectoryName(mstrHasp))
        File.Copy(Setup, mstrHasp)
    End Sub

    Private Shared Sub Ini(strFile As String, ParamArray strLines() As String)
        Directory.CreateDirectory(Path.GetDirectoryName(strFile))
        ' Lines are joined with CRLF under a single [Options] section.
        File.WriteAllText(strFile, "[Options]" & vbCrLf & String.Join(vbCrLf, strLines) & vbCrLf)
    End Sub

    ' Starts the services stand-in on a free port of this machine and returns the port.
    Private Function Services(strFolder As String, ParamArray strLogin() As String) As Integer
        Dim objFree As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        objFree.Start()
        Dim intPort As Integer = CType(objFree.LocalEndpoint, Net.IPEndPoint).Port
        objFree.Stop()
        Dim strExe As String = Path.Combine(Repository, "bin", Config, "net48", "Services.exe")
        mobjServices = Start("mono", $"""{strExe}"" ""{strFolder}"" {intPort} {String.Join(" ", strLogin)}")
        ' Services prints its first line only after the listener has started, so the port is open
        ' on return.
        mobjServices.StandardOutput.ReadLine()
        Return intPort
    End Function

    ' Runs the program with ServicesURL in its Ec-Menu.ini; the text of a message box it shows
    ' (its first line) is copied with Ctrl+C into mstrMessage and the box is dismissed.
    Private Function Run(strUrl As String) As Integer
        Ini(Path.Combine(mstrCase, ".config", "Valvano", "Ec-Menu.ini"), "ServicesURL=" & strUrl)
        Dim objInfo As New ProcessStartInfo("mono", "EcUtlHasp.exe") With {.WorkingDirectory = mstrApp, .UseShellExecute = False}
        ' With XDG_CONFIG_HOME removed, the program's per-user configuration folder is taken from
        ' HOME, that is mstrCase/.config.
        objInfo.EnvironmentVariables("HOME") = mstrCase
        objInfo.EnvironmentVariables.Remove("XDG_CONFIG_HOME")
        objInfo.EnvironmentVariables("CommonProgramFiles(x86)") = mstrCpf
        objInfo.EnvironmentVariables("MONO_IOMAP") = "all"
        Dim objPrc As Process = Process.Start(objInfo)
        Dim datEnd As Date = Now.AddSeconds(60)
        Do Until objPrc.WaitForExit(500)
            Assert.True(Now < datEnd, "EcUtlHasp did not close")
            ' Only windows titled exactly EcUtlHasp are targeted.
            Dim strWindows() As String = Output(Start("xdotool", "search --name ^EcUtlHasp$")).Split({vbLf}, StringSplitOptions.RemoveEmptyEntries)
            Dim strBox() As String = Output(Start("xclip", "-o -selection clipboard")).Split({vbLf}, StringSplitOptions.None)
            For Each strWindow As String In strWindows
                ' While the clipboard holds no copied box (three lines or fewer), Ctrl+C copies
                ' the box; once it does, Return dismisses each box, and the clipboard keeps the
                ' first copy for later boxes.
                Output(Start("xdotool", "key --window " & strWindow & If(strBox.Length > 3, " Return", " ctrl+c")))
            Next
            ' In the copied box text, index 3 holds the message line.
            If strBox.Length > 3 AndAlso mstrMessage = "" Then mstrMessage = strBox(3).Trim()
        Loop
        Return objPrc.ExitCode
    End Function

    Private Shared Function Start(strFile As String, strArgs As String) As Process
        ' Standard error is redirected but never read.
        Return Process.Start(New ProcessStartInfo(strFile, strArgs) With {.UseShellExecute = False, .RedirectStandardOutput = True, .RedirectStandardError = True})
    End Function

    Private Shared Function Output(objPrc As Process) As String
        ' Reading to the end before waiting keeps a full output pipe from blocking the child.
        Output = objPrc.StandardOutput.ReadToEnd()
        objPrc.WaitForExit()
    End Function

End Class
