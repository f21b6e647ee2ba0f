' Plays the web application's part for the library, and no more: the current folder is the web
' application's physical path (lay it out with stubs/layout.sh), Example.exe.config is its config
' file, and the command line gives what the web application would pass to Setup.BuildPhoneSfx.
' Usage: Example.exe schemeGUID aprFile paramsFile templatePath templateVersion NotSet|EXE|MSI|ZIP [sign]
' The build is not branded; BrandFileName in the params file names the setup and the download.
Module Program

    Function Main(ByVal args As String()) As Integer
        Dim physicalPath As String = Environment.CurrentDirectory & "/"
        AppDomain.CurrentDomain.SetData(".appPath", physicalPath)
        AppDomain.CurrentDomain.SetData(".appVPath", "/")
        Web.HttpContext.Current = New Web.HttpContext(New Web.Hosting.SimpleWorkerRequest("/", physicalPath, "", "", IO.StringWriter.Null))

        Dim params As String = IO.File.ReadAllText(args(2))
        Dim brandFileName As String = HelpersAutoprov.Params.GetParamValue(params, "\CompilerValue\BrandFileName", HelpersAutoprov.Params.paramsListDelimiter.LineBreak)
        Dim outputType As AutoprovLibs.v2.Setup.OutputSotwareType = [Enum].Parse(GetType(AutoprovLibs.v2.Setup.OutputSotwareType), args(5))
        Dim err As String = ""
        Dim buffSoftware As Byte() = Nothing
        Dim downloadFileName As String = ""
        Dim msiCreated As Boolean = False

        Dim built As Boolean = AutoprovLibs.v2.Setup.BuildPhoneSfx(err, buffSoftware, downloadFileName, msiCreated, IO.File.ReadAllBytes(args(1)), "", args(3), CInt(args(4)), args(0), "Ninja", False, brandFileName, brandFileName, params, outputType, args.Length > 6 AndAlso args(6) = "sign")

        Console.WriteLine("err: {0}", err)
        Console.WriteLine("download file name: {0}", downloadFileName)
        Console.WriteLine("bytes returned: {0}", If(buffSoftware Is Nothing, 0, buffSoftware.Length))
        Console.WriteLine("msiCreated: {0}", msiCreated)
        If outputType = AutoprovLibs.v2.Setup.OutputSotwareType.NotSet Then
            Console.WriteLine("output: C:\NinjaAutoprovAppData\Setups\{0}", args(0))
        ElseIf buffSoftware IsNot Nothing Then
            ' The web application would send these bytes as the download.
            IO.File.WriteAllBytes(downloadFileName, buffSoftware)
            Console.WriteLine("output: {0}", IO.Path.GetFullPath(downloadFileName))
        End If
        Return If(built, 0, 1)
    End Function
End Module
