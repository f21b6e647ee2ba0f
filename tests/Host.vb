' The tests share the working folder, the certificate file and the log, so they run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Plays the web application's part, as example/Program.vb does: the test output folder, laid out by
''' stubs/layout.sh, is the working folder and the physical path; tests/App.config is the config file.
''' </summary>
Public MustInherit Class Host
    Protected Shared ReadOnly WorkFolder As String = AppDomain.CurrentDomain.BaseDirectory
    ' This test assembly is the setup template: tests/Tests.vbproj fixes its version info.
    Protected Shared ReadOnly Template As String = GetType(Host).Assembly.Location
    Protected Shared ReadOnly AppDataFolder As String = "C:\NinjaAutoprovAppData\"

    Public Sub New()
        ' Read before the HttpContext is set, so that Mono takes the settings from tests/App.config
        ' rather than looking for a Web.config.
        HelpersAutoprov.Config.GetConfig(False)
        Environment.CurrentDirectory = WorkFolder
        AppDomain.CurrentDomain.SetData(".appPath", WorkFolder)
        Web.HttpContext.Current = New Web.HttpContext(New Web.Hosting.SimpleWorkerRequest("/", WorkFolder, "", "", IO.StringWriter.Null))
    End Sub

    ''' <summary>
    ''' A new scheme GUID, 32 hex characters, whose account files are put into the database; each
    ''' file holds its own name.
    ''' </summary>
    Protected Shared Function NewScheme(ParamArray fileNames As String()) As String
        Dim schemeGUID As String = Guid.NewGuid().ToString("N")
        For Each fileName In fileNames
            Query("INSERT INTO scheme_files (scheme_guid, file_name, file_bytes) VALUES (@p0, @p1, @p2)", schemeGUID, fileName, Text.Encoding.UTF8.GetBytes(fileName))
        Next
        Return schemeGUID
    End Function

    Protected Shared Function LogCount(ByVal kind As String) As Long
        Return CLng(Query("SELECT count(*) FROM software_log WHERE kind = @p0", kind))
    End Function

    Private Shared Function Query(ByVal sql As String, ParamArray values As Object()) As Object
        Using conn As New Npgsql.NpgsqlConnection(HelpersAutoprov.Config.GetConfig(False).ConnectionString)
            conn.Open()
            Using cmd As New Npgsql.NpgsqlCommand(sql, conn)
                For i As Integer = 0 To values.Length - 1
                    cmd.Parameters.AddWithValue("p" & i, values(i))
                Next
                Return cmd.ExecuteScalar()
            End Using
        End Using
    End Function

    ''' <summary>
    ''' BuildPhoneSfx as the web application calls it, for the licence brand "Ninja", with the
    ''' brandFileName "Brand" and the archiveName "Download".
    ''' </summary>
    Protected Shared Function Build(ByRef err As String, ByRef downloadFileName As String, ByRef msiCreated As Boolean, ByVal outputType As Setup.OutputSotwareType, ByVal schemeGUID As String, ByVal params As String, Optional ByVal isBrand As Boolean = False, Optional ByVal templateVersion As Integer = 8005000, Optional ByVal templatePath As String = Nothing, Optional ByVal softwareFolderPath As String = "", Optional ByVal apr As String = "APR data") As Byte()
        Dim buffSoftware As Byte() = Nothing
        Dim built As Boolean = Setup.BuildPhoneSfx(err, buffSoftware, downloadFileName, msiCreated, Text.Encoding.UTF8.GetBytes(apr), softwareFolderPath, If(templatePath, Template), templateVersion, schemeGUID, "Ninja", isBrand, "Brand", "Download", params, outputType, False)
        Assert.Equal(err = "", built)
        Return buffSoftware
    End Function

    ''' <summary>
    ''' The entries of an archive written by the Chilkat stand-in, by name, as text.
    ''' </summary>
    Protected Shared Function Entries(ByVal archive As Byte()) As Dictionary(Of String, String)
        Using zip As New ZipArchive(New IO.MemoryStream(archive))
            Return zip.Entries.ToDictionary(Function(e) e.FullName, Function(e) New IO.StreamReader(e.Open()).ReadToEnd())
        End Using
    End Function

    ''' <summary>
    ''' One self-extractor setting, as the Chilkat stand-in records it.
    ''' </summary>
    Protected Shared Function SfxSetting(ByVal archive As Byte(), ByVal name As String) As String
        Dim line = Entries(archive)(Chilkat.Zip.SettingsEntryName).Split({vbCrLf}, StringSplitOptions.None).First(Function(x) x.StartsWith(name & "="))
        Return line.Substring(name.Length + 1)
    End Function
End Class
