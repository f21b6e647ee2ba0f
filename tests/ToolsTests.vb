''' <summary>
''' Tests Setup's packaging tools, each on a throwaway ".exe" whose text is "setup", made under
''' WorkFolder by NewFile. PatchSoftwareInfo must append CRLF-led key=value lines, and log one entry
''' when it runs outside the working folder. SignSoftware must append a signature line when the
''' certificate exists in AppDataFolder, and otherwise leave the file unchanged. ExecuteCMD must
''' return the output or the error. Logging is checked by comparing LogCount before and after each
''' call.
''' </summary>
Public Class ToolsTests
    Inherits Host

    ''' <summary>
    ''' A GUID in "N" form gives each test its own 32-hex file name.
    ''' </summary>
    Private Shared Function NewFile() As String
        Dim path = IO.Path.Combine(WorkFolder, Guid.NewGuid().ToString("N") & ".exe")
        IO.File.WriteAllText(path, "setup")
        Return path
    End Function

    <Fact>
    Public Sub PatchSoftwareInfoStampsVersionAndStringsElseLogsTheFailure()
        Dim path = NewFile()
        ' The doubled quotes make the product My "Phone". The expected line drops the quotes and
        ' appends the version, and 8.5.0 with build 12 becomes 8.5.0.12.
        Setup.PatchSoftwareInfo(path, "8.5.0", "12", "My ""Phone""", "Desc", "Title")
        Dim patched = IO.File.ReadAllText(path)
        For Each line In {"FileVersion=8.5.0.12", "pv=8.5.0.12", "langid=1033", "product=My Phone 8.5.0", "desc=Desc", "title=Title", "company=Contoso Voice Systems Inc."}
            Assert.Contains(vbCrLf & line, patched)
        Next

        ' Elsewhere than the working folder verpatch cannot be started, and LogSoftwarePatchInfo is on.
        Dim logged = LogCount("SoftwarePatchVersion")
        Environment.CurrentDirectory = IO.Path.GetTempPath()
        Setup.PatchSoftwareInfo(path, "8.5.0", "12", "P", "D", "T")
        Assert.Equal(logged + 1, LogCount("SoftwarePatchVersion"))
    End Sub

    <Fact>
    Public Sub SignSoftwareUsesTheFixedCertificate()
        Dim certificate = IO.Path.Combine(AppDataFolder, "commodo_codesigning_2014.pfx")
        IO.File.WriteAllText(certificate, "throwaway certificate")
        Try
            Dim path = NewFile()
            Setup.SignSoftware(path)
            ' The expected text is "setup", then CRLF, then the certificate name and the uppercase
            ' hex SHA-256 of UTF-8 "setup", with the dashes removed.
            Assert.Equal("setup" & vbCrLf & "Signature=commodo_codesigning_2014.pfx SHA256=" & BitConverter.ToString(Security.Cryptography.SHA256.Create().ComputeHash(Text.Encoding.UTF8.GetBytes("setup"))).Replace("-", ""), IO.File.ReadAllText(path))
            Assert.True(IO.File.Exists(certificate))
        Finally
            ' Removing the certificate lets the next test run without it.
            IO.File.Delete(certificate)
        End Try
    End Sub

    <Fact>
    Public Sub SignSoftwareWithoutCertificateIsRefusedAndLoggedOnlyWhenAsked()
        ' This snapshot proves that a refused signing creates no files in AppDataFolder.
        Dim appData = IO.Directory.GetFiles(AppDataFolder)
        Dim config = HelpersAutoprov.Config.GetConfig(False)
        For Each logSign In {True, False}
            config.LogSoftwareSign = logSign
            Dim logged = LogCount("SoftwareSign")
            Dim path = NewFile()
            Setup.SignSoftware(path)
            Assert.Equal("setup", IO.File.ReadAllText(path))
            Assert.Equal(appData, IO.Directory.GetFiles(AppDataFolder))
            Assert.Equal(logged + If(logSign, 1, 0), LogCount("SoftwareSign"))
        Next
        config.LogSoftwareSign = True
    End Sub

    <Fact>
    Public Sub ExecuteCmdReturnsOutputElseTheError()
        Dim message As String = ""
        Assert.True(Setup.ExecuteCMD("echo", "hello", message))
        ' The message is a fixed prefix plus the program output, ending in LF.
        Assert.Equal("Process started: true, process response: hello" & vbLf, message)

        Assert.False(Setup.ExecuteCMD("no-such-program", "", message))
        Assert.Contains("no-such-program", message)
    End Sub
End Class
