' Stand-in for three Windows programs that Setup.vb runs from C:\NinjaAutoprovAppData\ and that
' cannot be had here: verpatch.exe, signtool.exe and MsiWrapperBatch.exe. stubs/layout.sh copies this
' program under those three names, and it acts by the name it was started under, on the file it is
' given, so the result shows what was asked of it. It contacts no network address.
Module Program

    Function Main(ByVal args As String()) As Integer
        Select Case IO.Path.GetFileNameWithoutExtension(Reflection.Assembly.GetEntryAssembly().Location).ToLower()
            Case "verpatch"
                Return VerPatch(args)
            Case "signtool"
                Return SignTool(args)
            Case "msiwrapperbatch"
                Return MsiWrapperBatch(args)
        End Select
        Console.WriteLine("Start this program as verpatch.exe, signtool.exe or MsiWrapperBatch.exe.")
        Return 1
    End Function

    ''' <summary>
    ''' verpatch "file" fileVersion /pv productVersion /langid id /s name "value" ...: appends the
    ''' versions and strings to the file as name=value lines, where verpatch rewrites the file's
    ''' version resource.
    ''' </summary>
    Function VerPatch(ByVal args As String()) As Integer
        Dim info As New Text.StringBuilder(vbCrLf & "FileVersion=" & args(1))
        Dim i As Integer = 2
        Do While i < args.Length - 1
            If args(i) = "/s" Then
                info.AppendFormat("{0}{1}={2}", vbCrLf, args(i + 1), args(i + 2))
                i += 3
            Else
                info.AppendFormat("{0}{1}={2}", vbCrLf, args(i).TrimStart("/"c), args(i + 1))
                i += 2
            End If
        Loop
        IO.File.AppendAllText(args(0), info.ToString())
        Return 0
    End Function

    ''' <summary>
    ''' signtool sign ... /f certificate ... "file": refuses when the certificate file does not
    ''' exist; else appends the signature, the certificate's file name and the SHA-256 of the file as
    ''' it was, to the file. The /t time-stamp server is not contacted.
    ''' </summary>
    Function SignTool(ByVal args As String()) As Integer
        Dim certificate As String = args(Array.IndexOf(args, "/f") + 1)
        Dim fileToSign As String = args(args.Length - 1)
        If Not IO.File.Exists(certificate) Then
            Console.Error.WriteLine("SignTool Error: The file {0} could not be found as a certificate.", certificate)
            Return 1
        End If
        Using sha = Security.Cryptography.SHA256.Create()
            Dim hash As String = BitConverter.ToString(sha.ComputeHash(IO.File.ReadAllBytes(fileToSign))).Replace("-", "")
            IO.File.AppendAllText(fileToSign, String.Format("{0}Signature={1} SHA256={2}", vbCrLf, IO.Path.GetFileName(certificate), hash))
        End Using
        Console.WriteLine("Successfully signed: {0}", fileToSign)
        Return 0
    End Function

    ''' <summary>
    ''' MsiWrapperBatch config="xml": writes the MSI named by Installer/Output/@FileName as an archive
    ''' holding the config (MsiWrapper.xml) and the EXE named by WrappedInstaller/Executable/@FileName.
    ''' </summary>
    Function MsiWrapperBatch(ByVal args As String()) As Integer
        Dim configPath As String = args(0).Substring("config=".Length)
        Dim config As New Xml.XmlDocument()
        config.LoadXml(IO.File.ReadAllText(configPath))
        Dim exePath As String = config.SelectSingleNode("/MsiWrapper/WrappedInstaller/Executable/@FileName").Value
        Using msi As New IO.Compression.ZipArchive(IO.File.Create(config.SelectSingleNode("/MsiWrapper/Installer/Output/@FileName").Value), IO.Compression.ZipArchiveMode.Create)
            IO.Compression.ZipFileExtensions.CreateEntryFromFile(msi, configPath, "MsiWrapper.xml")
            IO.Compression.ZipFileExtensions.CreateEntryFromFile(msi, exePath, IO.Path.GetFileName(exePath))
        End Using
        Console.WriteLine("MSI created from {0}", exePath)
        Return 0
    End Function
End Module
