' Stand-in for the EcCmd setup that EcUtlHasp downloads and runs with -quiet: it installs
' itself as EcCmd.dll in the System folder and as haspvlib_93180.dll in
' <CommonProgramFiles(x86)>\Aladdin Shared\HASP; exit code 0, or 1 when it cannot install.
Module Program

    Function Main(args As String()) As Integer
        Dim strSelf As String = Reflection.Assembly.GetExecutingAssembly().Location
        Dim strHasp As String = Environment.GetEnvironmentVariable("CommonProgramFiles(x86)") & "\Aladdin Shared\HASP"
        Try
            Directory.CreateDirectory(strHasp)
            File.Copy(strSelf, strHasp & "\haspvlib_93180.dll", True)
            File.Copy(strSelf, Environment.GetFolderPath(Environment.SpecialFolder.System) & "\EcCmd.dll", True)
            Return 0
        Catch ex As Exception
            Console.Error.WriteLine(ex.Message)
            Return 1
        End Try
    End Function

End Module
