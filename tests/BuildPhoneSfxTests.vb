Public Class BuildPhoneSfxTests
    Inherits Host

    ''' <summary>
    ''' One key=value a line, split by GetParamValue on vbLf. Brand holds quotes on purpose:
    ''' setup.ini keeps them, while the old-version command line expects them stripped ("My X").
    ''' </summary>
    Private Const BrandParams As String = "\CompilerValue\AppIDBrand={ABC-123}" & vbLf &
        "\CompilerValue\Brand=My ""X""" & vbLf &
        "\CompilerValue\BrandDesktop=My Phone" & vbLf &
        "\CompilerValue\BrandFileName=Brand" & vbLf &
        "\CompilerValue\CheckLic=0" & vbLf &
        "\CompilerValue\TAPI=1" & vbLf &
        "\CompilerValue\Deployment=2" & vbLf &
        "\CompilerValue\NoDesktopICOs=1" & vbLf &
        "\CompilerValue\NoWinStartGroup=1"

    <Fact>
    Public Sub ExeInMemoryHoldsSetupAprIniAndAccountFiles()
        Dim err As String = "", downloadFileName As String = "", msiCreated As Boolean
        ' Uses Build's defaults: not a brand build, templateVersion 8005000, and this test
        ' assembly as the template.
        Dim exe = Build(err, downloadFileName, msiCreated, Setup.OutputSotwareType.EXE, NewScheme("a.txt", "b.cfg"), BrandParams)

        Assert.Equal("", err)
        ' The download is named after archiveName "Download", not brandFileName; a ZIP build gives
        ' "Download.zip" instead.
        Assert.Equal("Download.exe", downloadFileName)
        Dim packed = Entries(exe)
        Assert.Equal(IO.File.ReadAllText(Template), packed("Brand.exe"))
        Assert.Equal("APR data", packed("Brand.apr"))
        Assert.Equal("a.txt", packed("a.txt"))
        Assert.Equal("b.cfg", packed("b.cfg"))
        ' Every key in this list appears, with an empty value when params lacks it, after a
        ' leading empty line; params keys outside the list, such as CheckLic and TAPI, are left
        ' out.
        Assert.Equal(String.Join(Environment.NewLine, {"", "[Brand]", "", "AppIDBrand={ABC-123}", "Brand=My ""X""", "BrandSetup=", "BrandDesktop=My Phone", "DelBrandDesktop=", "BrandFileName=Brand", "BrandMutex=", "ShowLicForm=", "ShowCustomForm1=", "ShowBuildForm="}), packed("setup.ini"))
        Assert.Equal("Brand.exe", SfxSetting(exe, "AutoRun"))
        Assert.Equal("%TMP%\Brand\", SfxSetting(exe, "ExeUnzipDir"))

        ' Single() also proves a ZIP build holds exactly one entry, the setup exe.
        Dim zipped = Entries(Build(err, downloadFileName, msiCreated, Setup.OutputSotwareType.ZIP, NewScheme("a.txt"), BrandParams)).Single()
        Assert.Equal("Download.zip", downloadFileName)
        Assert.Equal("Download.exe", zipped.Key)
        Assert.Contains(vbCrLf & "FileVersion=8.5.0.8.5.0.12", zipped.Value)
    End Sub

    <Fact>
    Public Sub SetupFileIsAlternativeThenBrandTemplateThenTemplateThenLicenseBrand()
        ' These files from the working folder have different contents, so comparing texts shows
        ' which one was packed as Brand.exe.
        Dim alternative = IO.Path.Combine(WorkFolder, "Chilkat.dll")
        Dim brandTemplate = IO.Path.Combine(WorkFolder, "AutoprovLibsv2.dll")
        Dim licenseBrandSetup = "C:\NinjaAutoprovAppData\Templates\Ninja.exe"
        IO.File.Copy(IO.Path.Combine(WorkFolder, "Npgsql.dll"), licenseBrandSetup, True)
        Dim both = "\CompilerValue\AlternativeSetup=" & alternative & vbLf & "\CompilerValue\SetupTemplate=" & brandTemplate

        ' Each case is params, isBrand, templatePath and the file expected as Brand.exe:
        ' AlternativeSetup beats SetupTemplate, SetupTemplate counts only for brand builds, and a
        ' missing template falls back to the licence brand's Templates\Ninja.exe.
        Dim cases = {
            Tuple.Create(both, True, Template, alternative),
            Tuple.Create("\CompilerValue\SetupTemplate=" & brandTemplate, True, Template, brandTemplate),
            Tuple.Create("\CompilerValue\SetupTemplate=" & brandTemplate, False, Template, Template),
            Tuple.Create("", False, "no-such-template.exe", licenseBrandSetup)}
        For Each c In cases
            Dim err As String = "", downloadFileName As String = "", msiCreated As Boolean
            Dim exe = Build(err, downloadFileName, msiCreated, Setup.OutputSotwareType.EXE, NewScheme(), c.Item1, isBrand:=c.Item2, templatePath:=c.Item3)
            Assert.Equal(IO.File.ReadAllText(c.Item4), Entries(exe)("Brand.exe"))
        Next
    End Sub

    <Fact>
    Public Sub InstallerCommandLineForBrandAndNonBrandBuilds()
        Dim schemeGUID = NewScheme()
        ' Doubled braces are escapes in String.Format, so a GUID 0123456789abcdef0123456789abcdef
        ' gives /AppIDBrand="{{01234567-89ab-cdef-0123-456789abcdef}" followed by /BrandMutex with
        ' the bare GUID.
        Dim appId = String.Format("/AppIDBrand=""{{{{{0}-{1}-{2}-{3}-{4}}}"" /BrandMutex=""{5}""", schemeGUID.Substring(0, 8), schemeGUID.Substring(8, 4), schemeGUID.Substring(12, 4), schemeGUID.Substring(16, 4), schemeGUID.Substring(20), schemeGUID)
        Dim tasks = " /verysilent /mergetasks=""!desktopicon, !quicklaunchicon, !createwinstartgroup"""

        ' Each case is isBrand, templateVersion and the expected AutoRunParams: brand builds add
        ' CheckLic and leave out the AppID, and below 8005000 the brand strings go on the command
        ' line because no setup.ini is packed.
        Dim cases = {
            Tuple.Create(True, 8005000, " /CheckLic=""0"" /TAPI=""1""" & tasks),
            Tuple.Create(False, 8005000, " /TAPI=""1""" & tasks & " " & appId),
            Tuple.Create(False, 8004000, " /Brand=""My X"" /BrandDesktop=""My Phone"" /BrandFileName=""Brand"" /TAPI=""1""" & tasks & " " & appId)}
        For Each c In cases
            Dim err As String = "", downloadFileName As String = "", msiCreated As Boolean
            Dim exe = Build(err, downloadFileName, msiCreated, Setup.OutputSotwareType.EXE, schemeGUID, BrandParams, isBrand:=c.Item1, templateVersion:=c.Item2)
            Assert.Equal(c.Item3, SfxSetting(exe, "AutoRunParams"))
            Assert.Equal(c.Item2 >= 8005000, Entries(exe).ContainsKey("setup.ini"))
        Next
    End Sub

    <Fact>
    Public Sub IconIsTheAccountsIcoElseTheDefaultIcon()
        Dim err As String = "", downloadFileName As String = "", msiCreated As Boolean
        Dim exe = Build(err, downloadFileName, msiCreated, Setup.OutputSotwareType.EXE, NewScheme("a.txt", "Logo.ICO"), BrandParams)
        ' An .ico among the account files, matched whatever its case, becomes the icon from its
        ' unpacked path, and the default icon is then not packed.
        Assert.EndsWith("/Logo.ICO", SfxSetting(exe, "ExeIconFile"))
        Assert.False(Entries(exe).ContainsKey("NinjaEnt.ico"))

        exe = Build(err, downloadFileName, msiCreated, Setup.OutputSotwareType.EXE, NewScheme("a.txt"), BrandParams)
        ' Without an account icon, App_Data\NinjaEnt.ico under the physical path is both the icon
        ' setting and a packed entry.
        Dim defaultIcon = IO.Path.Combine(WorkFolder, "App_Data\", "NinjaEnt.ico")
        Assert.Equal(defaultIcon, SfxSetting(exe, "ExeIconFile"))
        Assert.Equal(IO.File.ReadAllText(defaultIcon), Entries(exe)("NinjaEnt.ico"))
    End Sub

    <Fact>
    Public Sub EmptyAprAndMissingSetupFileAreRefused()
        ' Ends in "/" because softwareFolderPath is joined to names by plain concatenation, as
        ' schemeFolder shows further down.
        Dim folder = IO.Path.Combine(WorkFolder, Guid.NewGuid().ToString("N")) & "/"
        Dim err As String = "", downloadFileName As String = "", msiCreated As Boolean
        Build(err, downloadFileName, msiCreated, Setup.OutputSotwareType.EXE, NewScheme(), BrandParams, softwareFolderPath:=folder, apr:="")
        Assert.Equal("APR buffer is empty!", err)
        ' An empty APR is refused before any folder is made under softwareFolderPath.
        Assert.False(IO.Directory.Exists(folder))

        err = ""
        IO.File.Delete("C:\NinjaAutoprovAppData\Templates\Ninja.exe")
        Build(err, downloadFileName, msiCreated, Setup.OutputSotwareType.EXE, NewScheme(), "", templatePath:="", softwareFolderPath:=folder)
        Assert.Equal("File ""C:\NinjaAutoprovAppData\Templates\Ninja.exe"" does not exist!", err)
        ' Temp\ exists but is empty, so the failed build removed its own temp folder.
        Assert.Empty(IO.Directory.GetDirectories(IO.Path.Combine(folder, "Temp\")))
    End Sub

    <Fact>
    Public Sub FolderBuildWritesPatchedExeAndMsiAndKeepsEarlierExe()
        Dim folder = IO.Path.Combine(WorkFolder, Guid.NewGuid().ToString("N")) & "/"
        Dim schemeGUID = NewScheme("a.txt")
        Dim schemeFolder = folder & schemeGUID
        ' Two days old, past RemoveOldTempFolder___XXX's one-day limit, so it is deleted, while
        ' "new" is kept.
        Dim oldTemp = IO.Directory.CreateDirectory(IO.Path.Combine(folder, "Temp\", "old"))
        oldTemp.LastWriteTime = Now.AddDays(-2)
        Dim newTemp = IO.Directory.CreateDirectory(IO.Path.Combine(folder, "Temp\", "new"))
        IO.Directory.CreateDirectory(schemeFolder)
        IO.File.WriteAllText(IO.Path.Combine(schemeFolder, "old.msi"), "old")
        Dim exePath = IO.Path.Combine(schemeFolder, "8.5.0___8.5.0.12___Download.exe")
        IO.File.WriteAllText(exePath, "earlier build")
        ' The earlier exe is expected to be kept, renamed with this last write time as a
        ' yyyyMMddHHmmss suffix.
        IO.File.SetLastWriteTime(exePath, New DateTime(2020, 1, 2, 3, 4, 5))

        Dim err As String = "", downloadFileName As String = "", msiCreated As Boolean
        ' NotSet writes into the scheme folder and returns no bytes.
        Assert.Null(Build(err, downloadFileName, msiCreated, Setup.OutputSotwareType.NotSet, schemeGUID, BrandParams, softwareFolderPath:=folder))

        Assert.True(msiCreated)
        Assert.Equal("earlier build", IO.File.ReadAllText(IO.Path.Combine(schemeFolder, "8.5.0___8.5.0.12___Download_20200102030405.exe")))
        Dim exe = IO.File.ReadAllBytes(exePath)
        Assert.Equal("a.txt", Entries(exe)("a.txt"))
        Assert.Contains(vbCrLf & "FileVersion=8.5.0.8.5.0.12", IO.File.ReadAllText(exePath))
        Assert.False(IO.File.Exists(IO.Path.Combine(schemeFolder, "old.msi")))
        Using msi = ZipFile.OpenRead(IO.Path.Combine(schemeFolder, "8.5.0___8.5.0.12___Download.msi"))
            ' Same length as the patched exe on disk, so the MSI wraps the exe after patching.
            Assert.Equal(exe.Length, msi.GetEntry("8.5.0___8.5.0.12___Download.exe").Length)
        End Using
        Assert.False(IO.Directory.Exists(oldTemp.FullName))
        Assert.True(IO.Directory.Exists(newTemp.FullName))
    End Sub

    <Fact>
    Public Sub MsiInMemoryWrapsExeWithUpgradeCodeFromAppId()
        Dim err As String = "", downloadFileName As String = "", msiCreated As Boolean
        Dim msi = Build(err, downloadFileName, msiCreated, Setup.OutputSotwareType.MSI, NewScheme("a.txt"), BrandParams, isBrand:=True)

        Assert.Equal("", err)
        Assert.True(msiCreated)
        Assert.Equal("Download.msi", downloadFileName)
        Dim config As New Xml.XmlDocument()
        config.LoadXml(Entries(msi)("MsiWrapper.xml"))
        ' AppIDBrand is fixed in BrandParams, so the expected upgrade code stays the same although
        ' each run uses a new scheme.
        Assert.Equal("{2c941572-5bcf-69e2-8c0a-e2b4e89c1b0f}", config.SelectSingleNode("/MsiWrapper/Installer/UpgradeCode/@Value").Value)
        Assert.Equal("My Phone 8.5.0", config.SelectSingleNode("/MsiWrapper/Installer/ProductName/@Value").Value)
        ' The AppID loses its braces and gains "_is1".
        Assert.Equal("ABC-123_is1", config.SelectSingleNode("/MsiWrapper/WrappedInstaller/ApplicationId/@Value").Value)
        Assert.True(Entries(msi).ContainsKey("Download.exe"))

        ' Reset so that the assertion below reflects this call alone.
        msiCreated = False
        ' 8004999 is the highest version that is refused.
        Build(err, downloadFileName, msiCreated, Setup.OutputSotwareType.MSI, NewScheme("a.txt"), BrandParams, isBrand:=True, templateVersion:=8004999)
        Assert.Equal("Cannot create MSI pack for versions below 8.5.0...!", err)
        Assert.False(msiCreated)
    End Sub
End Class
