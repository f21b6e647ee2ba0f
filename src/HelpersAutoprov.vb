Namespace Global.HelpersAutoprov

    Public Class Params

        Public Enum paramsListDelimiter
            LineBreak
        End Enum

        ''' <summary>
        ''' params holds one key=value a line, e.g. \CompilerValue\Brand=My Brand. Returns the value of
        ''' key, or "" when it is absent.
        ''' </summary>
        Public Shared Function GetParamValue(ByVal params As String, ByVal key As String, ByVal delimiter As paramsListDelimiter) As String
            For Each line In params.Split({vbCrLf, vbLf}, StringSplitOptions.None)
                If line.StartsWith(key & "=") Then Return line.Substring(key.Length + 1)
            Next
            Return ""
        End Function
    End Class

    Public Class Software

        ''' <summary>
        ''' Creates the folder, or puts the failure's message into err.
        ''' </summary>
        Public Shared Sub CreateTempFolder(ByRef err As String, ByVal path As String)
            Try
                IO.Directory.CreateDirectory(path)
            Catch ex As Exception
                err = ex.Message
            End Try
        End Sub

        ''' <summary>
        ''' Deletes the folders under softwareFolderPath's Temp\ that were last written more than a day
        ''' ago, left behind by builds that failed. Newer ones may belong to a build still running.
        ''' </summary>
        Public Shared Sub RemoveOldTempFolder___XXX(ByVal softwareFolderPath As String)
            Dim tempFolder As New IO.DirectoryInfo(IO.Path.Combine(softwareFolderPath, "Temp\"))
            If Not tempFolder.Exists Then Return
            For Each folder In tempFolder.GetDirectories()
                If folder.LastWriteTime < Now.AddDays(-1) Then HelpersObnorelPublic.InOut.DeleteDirectory(folder.FullName)
            Next
        End Sub
    End Class

    ''' <summary>
    ''' The settings, read from the host's config file (the web application's Web.config): the
    ''' appSettings LogSoftwarePatchInfo and LogSoftwareSign, and the connection string "Autoprov".
    ''' </summary>
    Public Class Config
        Private Shared loaded As Config

        Public Property LogSoftwarePatchInfo As Boolean
        Public Property LogSoftwareSign As Boolean
        Public Property ConnectionString As String

        ''' <summary>
        ''' The settings are read once; reload reads the config file again.
        ''' </summary>
        Public Shared Function GetConfig(ByVal reload As Boolean) As Config
            If reload OrElse loaded Is Nothing Then
                System.Configuration.ConfigurationManager.RefreshSection("appSettings")
                System.Configuration.ConfigurationManager.RefreshSection("connectionStrings")
                Dim settings = System.Configuration.ConfigurationManager.AppSettings
                loaded = New Config With {
                    .LogSoftwarePatchInfo = CBool(If(settings("LogSoftwarePatchInfo"), "False")),
                    .LogSoftwareSign = CBool(If(settings("LogSoftwareSign"), "False")),
                    .ConnectionString = System.Configuration.ConfigurationManager.ConnectionStrings("Autoprov").ConnectionString}
            End If
            Return loaded
        End Function
    End Class

    ''' <summary>
    ''' Writes messages into the software_log table with their kind and time. Each call waits for
    ''' the database.
    ''' </summary>
    Public Class Log

        Public Shared Sub SoftwarePatchVersion(ByVal message As String)
            Write("SoftwarePatchVersion", message)
        End Sub

        Public Shared Sub SoftwareSign(ByVal message As String)
            Write("SoftwareSign", message)
        End Sub

        Private Shared Sub Write(ByVal kind As String, ByVal message As String)
            Using conn As New Npgsql.NpgsqlConnection(Config.GetConfig(False).ConnectionString)
                conn.Open()
                Using cmd As New Npgsql.NpgsqlCommand("INSERT INTO software_log (kind, message) VALUES (@kind, @message)", conn)
                    cmd.Parameters.AddWithValue("kind", kind)
                    cmd.Parameters.AddWithValue("message", message)
                    cmd.ExecuteNonQuery()
                End Using
            End Using
        End Sub
    End Class
End Namespace

Namespace Global.HelpersAutoprov.Queries.DB

    Public Class Files

        Public Class FileBuffer
            Public Property FileName As String
            Public Property FileBytes As Byte()
        End Class

        ''' <summary>
        ''' Returns the scheme's account files from the scheme_files table, ordered by name. Their
        ''' bytes are read only when withFileBytes is True.
        ''' </summary>
        Public Shared Function GetFiles(ByVal schemeGUID As String, ByVal withFileBytes As Boolean) As List(Of FileBuffer)
            Dim files As New List(Of FileBuffer)
            Using conn As New Npgsql.NpgsqlConnection(Config.GetConfig(False).ConnectionString)
                conn.Open()
                Using cmd As New Npgsql.NpgsqlCommand("SELECT file_name, file_bytes FROM scheme_files WHERE scheme_guid = @schemeGUID ORDER BY file_name", conn)
                    cmd.Parameters.AddWithValue("schemeGUID", schemeGUID)
                    Using reader = cmd.ExecuteReader()
                        While reader.Read()
                            files.Add(New FileBuffer With {.FileName = reader.GetString(0), .FileBytes = If(withFileBytes, CType(reader(1), Byte()), Nothing)})
                        End While
                    End Using
                End Using
            End Using
            Return files
        End Function
    End Class
End Namespace
