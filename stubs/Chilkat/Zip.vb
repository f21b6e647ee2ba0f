' Stand-in for Chilkat's Zip component, a commercial library that no registry serves here, with only
' the members that Setup.vb calls. It packs for real with System.IO.Compression, but WriteExe writes
' a plain zip archive, not a self-extracting program: the self-extractor's settings go into one more
' text entry, sfx-settings.txt, so that what the installer would run can be read back from the file.
Public Class Zip
    Public Const SettingsEntryName As String = "sfx-settings.txt"

    ' Each entry's name and how to get its bytes when the archive is written.
    Private ReadOnly entries As New List(Of KeyValuePair(Of String, Func(Of Byte())))

    Public Property AutoTemp As Boolean
    Public Property ExeSilentProgress As Boolean
    Public Property ExeNoInterface As Boolean
    Public Property ExeFinishNotifier As Boolean
    Public Property ExeWaitForSetup As Boolean
    Public Property TempDir As String
    Public Property AutoRun As String
    Public Property AutoRunParams As String
    Public Property ExeUnzipDir As String
    Public Property ExeIconFile As String
    Public Property OemCodePage As Integer

    ''' <summary>
    ''' No unlock code is known here, so this always answers False.
    ''' </summary>
    Public Function UnlockComponent(ByVal unlockCode As String) As Boolean
        Return False
    End Function

    ''' <summary>
    ''' The file is read when the archive is written. With saveExtraPath False the entry is named
    ''' by the file name alone.
    ''' </summary>
    Public Sub AppendOneFileOrDir(ByVal path As String, ByVal saveExtraPath As Boolean)
        entries.Add(New KeyValuePair(Of String, Func(Of Byte()))(If(saveExtraPath, path, IO.Path.GetFileName(path)), Function() IO.File.ReadAllBytes(path)))
    End Sub

    Public Sub AppendData(ByVal fileName As String, ByVal data As Byte())
        entries.Add(New KeyValuePair(Of String, Func(Of Byte()))(fileName, Function() data))
    End Sub

    Public Sub AppendString(ByVal fileName As String, ByVal str As String)
        AppendData(fileName, Text.Encoding.UTF8.GetBytes(str))
    End Sub

    ''' <summary>
    ''' Writes every appended entry and the self-extractor's settings into one archive at path.
    ''' </summary>
    Public Sub WriteExe(ByVal path As String)
        Dim settings As String = String.Join(vbCrLf, {
            "AutoTemp=" & AutoTemp, "ExeSilentProgress=" & ExeSilentProgress, "ExeNoInterface=" & ExeNoInterface,
            "ExeFinishNotifier=" & ExeFinishNotifier, "ExeWaitForSetup=" & ExeWaitForSetup, "TempDir=" & TempDir,
            "AutoRun=" & AutoRun, "AutoRunParams=" & AutoRunParams, "ExeUnzipDir=" & ExeUnzipDir,
            "ExeIconFile=" & ExeIconFile, "OemCodePage=" & OemCodePage})

        Write(IO.File.Create(path), entries.Concat({New KeyValuePair(Of String, Func(Of Byte()))(SettingsEntryName, Function() Text.Encoding.UTF8.GetBytes(settings))}))
    End Sub

    ''' <summary>
    ''' Gives the appended entries as a plain zip archive, without the self-extractor's settings.
    ''' </summary>
    Public Function WriteToMemory() As Byte()
        Dim stream As New IO.MemoryStream()
        Write(stream, entries)
        Return stream.ToArray()
    End Function

    ' Writes the entries as a zip archive into stream and closes it.
    Private Shared Sub Write(ByVal stream As IO.Stream, ByVal items As IEnumerable(Of KeyValuePair(Of String, Func(Of Byte()))))
        Using archive As New IO.Compression.ZipArchive(stream, IO.Compression.ZipArchiveMode.Create)
            For Each entry In items
                Dim bytes As Byte() = entry.Value.Invoke()
                Using entryStream = archive.CreateEntry(entry.Key).Open()
                    entryStream.Write(bytes, 0, bytes.Length)
                End Using
            Next
        End Using
    End Sub
End Class
