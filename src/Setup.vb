' Builds a self-extracting installer around a setup executable. BuildPhoneSfx picks the setup file
' and packs it into a Chilkat SFX archive together with the APR buffer, the account files, an icon
' and, for newer templates, a setup.ini. It also assembles the command line that the extracted
' setup is run with. The SFX is then either written to a throwaway folder and returned as EXE, MSI
' or ZIP bytes, or written to a per-scheme folder on disk. Each produced file has its version info
' patched before it is signed, and BuildMSI wraps an SFX in an MSI through an external wrapper
' tool. Every external tool runs through ExecuteCMD, and most failures are reported through the
' ByRef err string rather than by exceptions.
Imports System.Text
Imports HelpersAutoprov
Imports HelpersObnorelPublic
Imports HelpersObnorelPublic.XML

Public Class Setup

#Region "Methods"

    ''' <summary>
    ''' Selects where BuildPhoneSfx delivers its result. NotSet writes the SFX into the per-scheme
    ''' folder under softwareFolderPath. Every other value writes to a temp folder and returns bytes
    ''' in buffSoftware.
    ''' </summary>
    Public Enum OutputSotwareType
        NotSet = 0
        EXE = 1
        MSI = 2
        ZIP = 8
    End Enum

    ''' <summary>
    ''' One installer setting. ParamLong is the key looked up in the params text, and ParamShort is
    ''' its last path segment, used as the INI key or command-line switch name. ForNonBrand lets the
    ''' setting reach the command line of non-brand builds. ForIniFile marks settings that go into
    ''' setup.ini for newer templates, and onto the command line for older ones.
    ''' </summary>
    Private Class CompilerParam
        Public Property ParamLong As String
        Public Property ParamShort As String
        Public Property ForNonBrand As Boolean
        Public Property ForIniFile As Boolean
        Public Property Value As String
    End Class


    ''' <summary>
    ''' Returns True only when err ends up empty, so the caller must pass err in as "": any prior
    ''' text skips all packaging. Results come back through the ByRef arguments. buffSoftware and
    ''' downloadFileName are filled only for EXE, MSI and ZIP output. msiCreated reports whether the
    ''' MSI wrapper process started.
    ''' </summary>
    Public Shared Function BuildPhoneSfx(ByRef err As String, ByRef buffSoftware As Byte(), ByRef downloadFileName As String, ByRef msiCreated As Boolean, ByVal buffAPR As Byte(), ByVal softwareFolderPath As String, ByVal softwareTemplatePath As String, ByVal softwareTemplateVersion As Integer, ByVal schemeGUID As String, ByVal licenseBrandName As String, ByVal isBrand As Boolean, ByVal brandFileName As String, ByVal archiveName As String, ByVal params As String, bufferOutputType As OutputSotwareType, ByVal doSignSoftware As Boolean) As Boolean
        If buffAPR Is Nothing OrElse buffAPR.Length = 0 Then
            err = "APR buffer is empty!"
            Return False
        End If

        ' The default folder ends with a backslash. The NotSet branch joins softwareFolderPath and
        ' schemeGUID by plain concatenation, so a caller-supplied path needs that trailing
        ' separator too.
        If softwareFolderPath = "" Then softwareFolderPath = "C:\NinjaAutoprovAppData\Setups\"
        Software.RemoveOldTempFolder___XXX(softwareFolderPath)

        'create temp folder for files inside SFX 
        'this temp folder will be autodelete after SFX finish
        Dim sfxTempFolder As String = Common.NewGUID(16)
        ' Working folder for files that go into the archive. It is deleted at the end of the
        ' method on every path that does not throw.
        Dim sfxPath As String = IO.Path.Combine(softwareFolderPath, "Temp\", sfxTempFolder)
        Software.CreateTempFolder(err, sfxPath)

        'define sfx constants
        Dim sfxAPRFileName As String = String.Format("{0}.apr", brandFileName)
        Dim sfxExeFileName As String = String.Format("{0}.exe", brandFileName) 'Unique software name here!~
        Dim sfxDownloadFileName As String = String.Format("{0}.exe", archiveName) 'Constant for MSI detection with generic name
        Dim sfxMsiFileName As String = String.Format("{0}.msi", archiveName) 'Constant for MSI detection with generic name
        ' Brand builds unpack into a fixed folder name, and non-brand builds unpack into a folder
        ' named after brandFileName.
        Dim sfxUnzipToFolder As String = String.Format("%TMP%\{0}\", IIf(isBrand, "melvarex", brandFileName))

        ' Everything below runs only while err is empty, so a failure reported through err by the
        ' temp-folder creation skips packaging but still reaches the cleanup at the end.
        If err = "" Then

            'AlternativeSetup
            'SetupTemplate
            'Template
            Dim alternativeSetup As String = HelpersAutoprov.Params.GetParamValue(params, "\CompilerValue\AlternativeSetup", HelpersAutoprov.Params.paramsListDelimiter.LineBreak)
            Dim setupTemplate As String = IIf(isBrand, HelpersAutoprov.Params.GetParamValue(params, "\CompilerValue\SetupTemplate", HelpersAutoprov.Params.paramsListDelimiter.LineBreak), "")
            Dim setupFileName As String = "" 'If brand zip brand setup file else software template PE

            'decide which setup file we going to user for zipping.
            'currenty allowed parameters for Setup File{end}
            If alternativeSetup > "" Then
                setupFileName = alternativeSetup
            ElseIf setupTemplate > "" Then
                setupFileName = setupTemplate
            ElseIf (softwareTemplatePath > "") AndAlso (IO.File.Exists(softwareTemplatePath)) Then
                setupFileName = softwareTemplatePath
            Else
                setupFileName = String.Format("{0}{1}.exe", "C:\NinjaAutoprovAppData\Templates\", licenseBrandName)
            End If

            'copy setup file to SFX temp folder
            If IO.File.Exists(setupFileName) Then
                ' The setup is copied under the unique brand exe name. That copy, not the source,
                ' is what gets signed and zipped.
                InOut.CopyFile(err, setupFileName, IO.Path.Combine(sfxPath, sfxExeFileName))
            Else
                err = String.Format("File ""{0}"" does not exist!", setupFileName)
            End If

            If err = "" Then

                ' APR package creation
                Dim sfx As New Chilkat.Zip
                sfx.UnlockComponent("<CHILKAT_UNLOCK_CODE>")
                ' Signing happens before the file is appended, so the archive carries the signed
                ' copy.
                If doSignSoftware Then SignSoftware(IO.Path.Combine(sfxPath, sfxExeFileName))
                sfx.AppendOneFileOrDir(IO.Path.Combine(sfxPath, sfxExeFileName), False)
                ' The APR buffer is stored from memory under brandFileName.apr. No file is written
                ' to disk for it.
                sfx.AppendData(sfxAPRFileName, buffAPR)

                ' Every setting below is read from the params text under this prefix.
                ' SetCompilerParamsValues trims the prefix away to form each short name.
                Const paramPrefix As String = "\CompilerValue\"

                Dim compilerParams = New List(Of CompilerParam)()
                ' Exactly one entry exists per key. The later Find(...).Value calls for
                ' AppIDBrand, BrandFileName and BrandDesktop rely on that, because a missing entry
                ' would make Find return Nothing.
                compilerParams.Add(New CompilerParam() With {.ForNonBrand = False, .ForIniFile = True, .ParamLong = paramPrefix & "AppIDBrand"})
                compilerParams.Add(New CompilerParam() With {.ForNonBrand = True, .ForIniFile = True, .ParamLong = paramPrefix & "Brand"})
                compilerParams.Add(New CompilerParam() With {.ForNonBrand = True, .ForIniFile = True, .ParamLong = paramPrefix & "BrandSetup"})
                compilerParams.Add(New CompilerParam() With {.ForNonBrand = True, .ForIniFile = True, .ParamLong = paramPrefix & "BrandDesktop"})
                compilerParams.Add(New CompilerParam() With {.ForNonBrand = True, .ForIniFile = True, .ParamLong = paramPrefix & "DelBrandDesktop"})
                compilerParams.Add(New CompilerParam() With {.ForNonBrand = True, .ForIniFile = True, .ParamLong = paramPrefix & "BrandFileName"})
                compilerParams.Add(New CompilerParam() With {.ForNonBrand = False, .ForIniFile = True, .ParamLong = paramPrefix & "BrandMutex"})
                compilerParams.Add(New CompilerParam() With {.ForNonBrand = False, .ForIniFile = False, .ParamLong = paramPrefix & "CheckLic"})
                compilerParams.Add(New CompilerParam() With {.ForNonBrand = True, .ForIniFile = False, .ParamLong = paramPrefix & "CTIChecked"})
                compilerParams.Add(New CompilerParam() With {.ForNonBrand = True, .ForIniFile = False, .ParamLong = paramPrefix & "Dir"})
                compilerParams.Add(New CompilerParam() With {.ForNonBrand = True, .ForIniFile = False, .ParamLong = paramPrefix & "OTL"})
                compilerParams.Add(New CompilerParam() With {.ForNonBrand = True, .ForIniFile = True, .ParamLong = paramPrefix & "ShowLicForm"})
                compilerParams.Add(New CompilerParam() With {.ForNonBrand = True, .ForIniFile = True, .ParamLong = paramPrefix & "ShowCustomForm1"})
                compilerParams.Add(New CompilerParam() With {.ForNonBrand = True, .ForIniFile = True, .ParamLong = paramPrefix & "ShowBuildForm"})
                compilerParams.Add(New CompilerParam() With {.ForNonBrand = True, .ForIniFile = False, .ParamLong = paramPrefix & "StartSoft"})
                compilerParams.Add(New CompilerParam() With {.ForNonBrand = True, .ForIniFile = False, .ParamLong = paramPrefix & "TAPI"})

                ' Must run before any Value or ParamShort is read, because it fills both fields in
                ' place for every entry.
                Setup.SetCompilerParamsValues(compilerParams, params)

                ' Braces are stripped for the app config. For example, "{A1B2}" becomes "A1B2".
                ' This brace-free value is also the seed BuildMSI hashes into the upgrade code.
                Dim appIDBrand = compilerParams.Find(Function(x) x.ParamLong = paramPrefix & "AppIDBrand").Value
                'we need to reformat appIDBrand, since this value is send to app config, not installed
                appIDBrand = Replace(Replace(appIDBrand, "{", ""), "}", "")
                'END -NOT Template compiler params

                'APR package for versions NinjaClientSetup.exe - 8.5.0 only
                '------------------------------------------------------------
                If softwareTemplateVersion >= 8005000 Then
                    ' The INI text is a leading blank line, then "[Brand]", then one "Short=Value"
                    ' line per ForIniFile entry. Entries with empty values are still written, for
                    ' example "BrandMutex=".
                    Dim sbSetupIniData As New StringBuilder()

                    sbSetupIniData.AppendLine()
                    sbSetupIniData.Append("[Brand]")
                    sbSetupIniData.AppendLine()

                    For Each lParam As CompilerParam In compilerParams.FindAll(Function(x) x.ForIniFile)
                        sbSetupIniData.AppendLine()
                        sbSetupIniData.AppendFormat("{0}={1}", lParam.ParamShort, lParam.Value)
                    Next

                    ' Stored in the archive from the string, next to the setup exe, so the
                    ' extracted setup finds it in its own folder.
                    sfx.AppendString("setup.ini", sbSetupIniData.ToString())
                End If
                'APR package for versions below setup 8.5.0 version need to be created CabProj with "setup.ini" and appended to image1.cab file
                '------------------------------------------------------------


                'BEGIN files to zip
                Dim fileBuffers = HelpersAutoprov.Queries.DB.Files.GetFiles(schemeGUID, True)

                ' Each stored file of the scheme goes into the archive under its own file name.
                For Each accountFile In fileBuffers
                    sfx.AppendData(accountFile.FileName, accountFile.FileBytes)
                Next

                'IF THERE IS AN .ICO FILE IN THE ACCOUNT USE IT AS ICON FOR  Software INSTALLER
                Dim sfxIconFileName As String = ""
                ' Picks the first account file ending in .ico, ignoring case. If there is none,
                ' the default icon is used.
                Dim sfxIcon = fileBuffers.Find(Function(x) x.FileName.EndsWith(".ico", True, System.Globalization.CultureInfo.InvariantCulture))
                If sfxIcon Is Nothing Then
                    'USE THE DEFAULT NINJA ICON
                    Dim iconFileName = IO.Path.Combine(System.Web.HttpContext.Current.Request.PhysicalApplicationPath, "App_Data\", "NinjaEnt.ico")
                    sfxIconFileName = iconFileName

                    'AGIAN IT SHOULD BE A STUPID BUG FILEEXISTS FUNCTION 
                    Dim iconErr As String = ""
                    ' The bytes are loaded instead of checking File.Exists. The icon is added to
                    ' the archive only when the read returned a non-empty buffer. ExeIconFile
                    ' still points at this path either way.
                    Dim bytesIcon As Byte() = InOut.FileToByteArray(iconErr, iconFileName)
                    If bytesIcon IsNot Nothing Then
                        If bytesIcon.Length > 0 Then
                            sfx.AppendData("NinjaEnt.ico", bytesIcon)
                        End If
                    End If
                Else
                    ' The account icon is written into the working folder so ExeIconFile can name
                    ' a real file on disk when the SFX is written.
                    sfxIconFileName = IO.Path.Combine(sfxPath, sfxIcon.FileName)
                    Dim iconErr As String = ""
                    InOut.BytesToFile(iconErr, sfxIcon.FileBytes, sfxIconFileName)
                End If

                'sets parameters for exe compression
                ' Unpack to temp C:\windows and no this x64 folder in win2008 server by "%TMP%\melvarex\" parameter
                ' folder from compression Ex: %TMP%\melvarex\
                ' AUTO SETUP
                With sfx
                    ' The SFX unpacks without UI into sfxUnzipToFolder, runs sfxExeFileName, and
                    ' waits for the setup to finish. Code page 65001 is UTF-8, used for the names
                    ' stored in the archive.
                    .AutoTemp = False
                    .ExeSilentProgress = True
                    .ExeNoInterface = True
                    .ExeFinishNotifier = False
                    .ExeWaitForSetup = True
                    .TempDir = softwareFolderPath
                    .AutoRun = sfxExeFileName
                    .ExeUnzipDir = sfxUnzipToFolder
                    .ExeIconFile = sfxIconFileName
                    .OemCodePage = 65001
                End With

                'CALCULATE SILENT PARAMETERS
                '------------------------------------------

                Dim compilerParamsUseOld = (softwareTemplateVersion < 8005000)
                Dim compilerParamsForSfxCommandLine As New StringBuilder()
                'We need to check user settings. Some settings are valid for new software, but for
                'old software we need to put into INI file instead of command line parameters
                'Originaly these two kind of parameters will look like this
                '.Add("CheckLic", "0")
                'but new version need to be like this
                '.Add("CheckLicense", "0")

                For Each lParam In compilerParams.FindAll(Function(x) CBool(IIf(isBrand, True, x.ForNonBrand)))
                    ' A setting is emitted only if it has a value, and only if it is
                    ' command-line-only or the template is old. For example, ShowLicForm=1 becomes
                    ' /ShowLicForm="1" when softwareTemplateVersion is below 8005000. From 8005000
                    ' up it appears only in setup.ini. Double quotes are removed from values so
                    ' they cannot break the quoted switch.
                    If (lParam.Value > "") AndAlso ((Not lParam.ForIniFile) Or (lParam.ForIniFile And compilerParamsUseOld)) Then
                        compilerParamsForSfxCommandLine.AppendFormat(" /{0}=""{1}""", lParam.ParamShort, Replace(lParam.Value, """", ""))
                    End If
                Next
                'END parameters for exe compression

                'Deployment parameter
                'All or not checked password field cause silent installation
                'Quiet Installation 	Default 	Only show progress bar and hide command buttons
                'Very Quiet Installation 	Hide 	Not visible to the end user. No output!

                '0 - everything is hidden and visible only on demand
                '1 - by demand
                '2 - everything is visible
                Dim deployValue As String = HelpersAutoprov.Params.GetParamValue(params, "\CompilerValue\Deployment", HelpersAutoprov.Params.paramsListDelimiter.LineBreak)
                ' Any value other than "1" or "2", including empty, adds no silence switch.
                If deployValue = "1" Then
                    compilerParamsForSfxCommandLine.Append(" /silent")
                ElseIf deployValue = "2" Then
                    compilerParamsForSfxCommandLine.Append(" /verysilent")
                End If

                'NoDesktopICOs
                Dim sfxTaskList As New ArrayList()
                Dim noDesktopICOsValue As String = HelpersAutoprov.Params.GetParamValue(params, "\CompilerValue\NoDesktopICOs", HelpersAutoprov.Params.paramsListDelimiter.LineBreak)
                If noDesktopICOsValue = "1" Then
                    sfxTaskList.Add("!desktopicon")
                    sfxTaskList.Add("!quicklaunchicon")
                End If

                'NoWinStartGroup
                Dim noWinStartGroupValue As String = HelpersAutoprov.Params.GetParamValue(params, "\CompilerValue\NoWinStartGroup", HelpersAutoprov.Params.paramsListDelimiter.LineBreak)
                If noWinStartGroupValue = "1" Then
                    sfxTaskList.Add("!createwinstartgroup")
                End If

                If sfxTaskList.Count > 0 Then
                    'if task list writes on command line not to be as updatable option
                    'so if tasks are provided user can not update them
                    'he will never see them under Programs\Features too.. for now
                    'so they have to be removed after execution if needed.
                    compilerParamsForSfxCommandLine.AppendFormat(" /mergetasks=""{0}""", Common.ArrayToString(sfxTaskList, ", "))
                End If

                ' Non-brand builds skip AppIDBrand and BrandMutex in the loop above because both
                ' have ForNonBrand False. When a BrandFileName is set, this block supplies both
                ' switches with values derived from schemeGUID instead.
                If Not (isBrand) And (compilerParams.Find(Function(x) x.ParamLong = paramPrefix & "BrandFileName").Value > "") Then
                    'sorry, but we need to do this, since we are using tech directly
                    Dim strAppIDBrand As String = paramPrefix & "AppIDBrand"
                    Dim strBrandMutex As String = paramPrefix & "BrandMutex"

                    ' Reduces the prefixed keys to their short names, for example
                    ' "\CompilerValue\AppIDBrand" becomes "AppIDBrand", so the switch names match
                    ' those used in the loop.
                    If strAppIDBrand > "" AndAlso strAppIDBrand.IndexOf("\") > -1 Then strAppIDBrand = strAppIDBrand.Substring(strAppIDBrand.LastIndexOf("\") + 1)
                    If strBrandMutex > "" AndAlso strBrandMutex.IndexOf("\") > -1 Then strBrandMutex = strBrandMutex.Substring(strBrandMutex.LastIndexOf("\") + 1)

                    ' Expects schemeGUID to have at least 32 characters. Substring throws on a
                    ' shorter value, and nothing in this method catches that. The slices follow
                    ' the 8-4-4-4-12 grouping of a GUID.
                    Dim s1 = schemeGUID.Substring(0, 8)
                    Dim s2 = schemeGUID.Substring(8, 4)
                    Dim s3 = schemeGUID.Substring(12, 4)
                    Dim s4 = schemeGUID.Substring(16, 4)
                    Dim s5 = schemeGUID.Substring(20, 12)
                    Dim newGUID = String.Format("{{{{{0}-{1}-{2}-{3}-{4}}}", s1, s2, s3, s4, s5)
                    compilerParamsForSfxCommandLine.AppendFormat(" /{0}=""{1}""", strAppIDBrand, newGUID)
                    compilerParamsForSfxCommandLine.AppendFormat(" /{0}=""{1}""", strBrandMutex, schemeGUID)
                End If

                ' AutoRunParams is left at its default when no switch was produced.
                If compilerParamsForSfxCommandLine.Length > 0 Then sfx.AutoRunParams = compilerParamsForSfxCommandLine.ToString()

                'BEGIN Patch software info with version from primary DLL
                'Phone software info
                '------------------------------------------------------------
                Dim versionNumber As String = ""
                Dim buildNumber As String = ""
                ' Version data is read from the source setup file that was chosen above. That file
                ' was confirmed to exist before err could stay empty.
                Dim ver As FileVersionInfo = FileVersionInfo.GetVersionInfo(setupFileName)
                If ver IsNot Nothing Then
                    versionNumber = ver.ProductVersion.Trim()
                    buildNumber = ver.FileVersion.Trim()
                End If

                ' The BrandDesktop value serves as the product name for version patching and for
                ' the MSI product name.
                Dim productName As String = compilerParams.Find(Function(x) x.ParamLong = paramPrefix & "BrandDesktop").Value
                Dim softwareNameWithVersion As String = String.Format("{0} {1}", productName, versionNumber)

                'BEGIN EXE, MSI or ZIP
                If bufferOutputType > OutputSotwareType.NotSet Then

                    downloadFileName = sfxDownloadFileName
                    Dim sfxTempDir = IO.Path.Combine(softwareFolderPath, "Temp\", Common.NewGUID(16))
                    Dim sfxFilePath = IO.Path.Combine(sfxTempDir, downloadFileName)
                    Dim sfxDirInfo As New IO.DirectoryInfo(sfxTempDir)

                    Try
                        sfxDirInfo.Create()

                        sfx.WriteExe(sfxFilePath)
                        ' Version resources are patched before signing, because changing a signed
                        ' executable would invalidate its signature.
                        PatchSoftwareInfo(sfxFilePath, versionNumber, buildNumber, productName, productName, productName)
                        If doSignSoftware Then SignSoftware(sfxFilePath)

                        If bufferOutputType = OutputSotwareType.EXE Then
                            buffSoftware = InOut.FileToByteArray(err, sfxFilePath)
                        ElseIf bufferOutputType = OutputSotwareType.MSI Then
                            ' Only templates from 8005000 up get an MSI. For older ones, err is
                            ' set and buffSoftware stays unset.
                            If (softwareTemplateVersion < 8005000) Then
                                err = "Cannot create MSI pack for versions below 8.5.0...!"
                            Else
                                Dim msiFilePath As String = ""
                                ' BuildMSI sets msiFilePath to the exe path with an .msi
                                ' extension, in the same temp folder. The download name switches
                                ' to archiveName.msi.
                                msiCreated = BuildMSI(err, msiFilePath, sfxFilePath, appIDBrand, softwareNameWithVersion, doSignSoftware)
                                downloadFileName = sfxMsiFileName
                                buffSoftware = InOut.FileToByteArray(err, msiFilePath)
                            End If
                        ElseIf bufferOutputType = OutputSotwareType.ZIP Then
                            ' The signed EXE is packed alone into a zip archive of the same base
                            ' name.
                            Dim zip As New Chilkat.Zip
                            zip.AppendOneFileOrDir(sfxFilePath, False)
                            downloadFileName = String.Format("{0}.zip", archiveName)
                            buffSoftware = zip.WriteToMemory()
                        End If

                        ' Removes the temp folder once the bytes are in memory. Any exception
                        ' before this line is turned into err, and the folder is left behind.
                        InOut.DeleteDirectory(sfxTempDir)
                    Catch ex As Exception
                        err = ex.Message
                    End Try
                Else
                    ' Persistent output folder: softwareFolderPath concatenated directly with
                    ' schemeGUID.
                    Dim sfxFinalDirectoryInfo As New IO.DirectoryInfo(String.Format("{0}{1}", softwareFolderPath, schemeGUID))
                    If Not (sfxFinalDirectoryInfo.Exists) Then
                        Try
                            sfxFinalDirectoryInfo.Create()
                        Catch
                            err = "Cannot create sub folder in application folder!"
                        End Try
                    End If

                    If err = "" Then

                        ' Existing MSIs in the scheme folder are cleared first. A new MSI is
                        ' produced below only for templates from 8005000 up, so no stale MSI
                        ' remains for older ones.
                        Dim msiFiles() As String = IO.Directory.GetFiles(sfxFinalDirectoryInfo.FullName, "*.msi", IO.SearchOption.TopDirectoryOnly)
                        For Each fileName In msiFiles
                            InOut.DeleteFile(fileName)
                        Next

                        ' The name carries version, build and archive name, for example
                        ' "8.5___8.5.12___Setup.exe" for versionNumber "8.5", buildNumber "8.5.12"
                        ' and archiveName "Setup".
                        sfxDownloadFileName = String.Format("{0}___{1}___{2}.exe", versionNumber, buildNumber, archiveName)
                        Dim sfxOutFullFileName As String = IO.Path.Combine(sfxFinalDirectoryInfo.FullName, sfxDownloadFileName)

                        Dim fi = New IO.FileInfo(sfxOutFullFileName)
                        ' An existing file of the same name is kept by renaming it with its
                        ' last-write time inserted before the extension, in yyyyMMddHHmmss form.
                        If fi.Exists Then
                            Dim fiLastModifyDatetime As DateTime = fi.LastWriteTime
                            Dim fileNamePart As String = sfxOutFullFileName.Substring(0, sfxOutFullFileName.LastIndexOf("."))
                            fileNamePart = String.Format("{0}_{1}{2}", fileNamePart, Format(fiLastModifyDatetime, "yyyyMMddHHmmss"), fi.Extension)
                            fi.MoveTo(fileNamePart)
                        End If

                        'Write ZIP to directory
                        sfx.WriteExe(sfxOutFullFileName)
                        PatchSoftwareInfo(sfxOutFullFileName, versionNumber, buildNumber, productName, productName, productName)
                        If doSignSoftware Then SignSoftware(sfxOutFullFileName)

                        If softwareTemplateVersion >= 8005000 Then
                            ' The MSI path is not needed here, so a literal is passed for the
                            ' ByRef argument. BuildMSI places the MSI beside the exe anyway.
                            msiCreated = BuildMSI(err, "", sfxOutFullFileName, appIDBrand, softwareNameWithVersion, doSignSoftware)
                        End If
                    End If
                End If
            End If
        End If

        ' Removes the packing folder on every path that reaches here, whether it succeeded or not.
        InOut.DeleteDirectory(sfxPath)
        Return (err = "")
    End Function

    ''' <summary>
    ''' Produces an MSI next to sfxFilePath by writing a wrapper config XML beside it and running
    ''' the wrapper tool. msiFilePath is set before the tool runs, so it holds a path even when the
    ''' MSI was not made. The return value means the tool process started, not that it succeeded.
    ''' </summary>
    Private Shared Function BuildMSI(ByRef cmdMessage As String, ByRef msiFilePath As String, ByVal sfxFilePath As String, appId As String, ByVal productName As String, ByVal doSignSoftware As Boolean) As Boolean
        '	1 - creating config file
        '	2 - MSIWrapper/MsiWrapper.exe C:\1\generatedConfig.xml
        '	3 - 2 file will be created in 1 directory with name of xml, MSI and EXE (if use UAC adding)


        Dim cmdPath As String = sfxFilePath
        ' Strips the extension so the .msi and .xml files share the exe's base name. The path must
        ' contain a dot, because otherwise Substring gets a negative length and throws.
        sfxFilePath = sfxFilePath.Substring(0, sfxFilePath.LastIndexOf("."))

        msiFilePath = sfxFilePath & ".msi"

        Dim xmlFilePath As String = sfxFilePath & ".xml"

        Dim AppID_engine As String = (String.Format("{0}_is1", appId))
        ' The upgrade code is a deterministic hash of appId, so every build for the same appId
        ' shares it. The inserts at 8, 13, 18 and 23 count the dashes already added. For example,
        ' "0123456789abcdef0123456789abcdef" becomes "{01234567-89ab-cdef-0123-456789abcdef}".
        Dim UpgradeCode_engine As String = HelpersObnorelPublic.Crypt.MD5.MD5Hash(appId, HelpersObnorelPublic.Crypt.MD5.MD5Format.Hex)
        UpgradeCode_engine = UpgradeCode_engine.Insert(8, "-")
        UpgradeCode_engine = UpgradeCode_engine.Insert(13, "-")
        UpgradeCode_engine = UpgradeCode_engine.Insert(18, "-")
        UpgradeCode_engine = UpgradeCode_engine.Insert(23, "-")
        UpgradeCode_engine = String.Format("{{{0}}}", UpgradeCode_engine)

        ' Every section below is appended under ChildNodes(1) of this document, which the code
        ' treats as the MsiWrapper root.
        Dim XML_Doc = XmlBuilder.XmlInitXmlDoc("MsiWrapper")

        Dim AttributeList0 As New List(Of XmlBuilder.XmlNodeAttribute)
        ' One Detect/Value pair, reused for IconFile, Manufacturer, ProductVersion and the
        ' comment, contact and link nodes.
        AttributeList0.Add(New XmlBuilder.XmlNodeAttribute("Detect", "executable"))
        AttributeList0.Add(New XmlBuilder.XmlNodeAttribute("Value", ""))

        Dim AttributeList1 As New List(Of XmlBuilder.XmlNodeAttribute)
        ' ProductName alone carries an explicit value, the name plus version built by the caller.
        AttributeList1.Add(New XmlBuilder.XmlNodeAttribute("Detect", ""))
        AttributeList1.Add(New XmlBuilder.XmlNodeAttribute("Value", productName))

        ' <Installer>...</Installer>
        Dim xInstaller = XmlBuilder.XmlAppendNode(XML_Doc, XML_Doc.ChildNodes(1), "Installer", "")
        XmlBuilder.XmlAppendNode(XML_Doc, xInstaller, "IconFile", AttributeList0, "")
        XmlBuilder.XmlAppendNode(XML_Doc, xInstaller, "Output", New XmlBuilder.XmlNodeAttribute("FileName", msiFilePath), "")
        XmlBuilder.XmlAppendNode(XML_Doc, xInstaller, "InstallPrivileges", New XmlBuilder.XmlNodeAttribute("Value", "Elevated"), "")
        XmlBuilder.XmlAppendNode(XML_Doc, xInstaller, "PerUser", New XmlBuilder.XmlNodeAttribute("Value", "auto"), "")
        XmlBuilder.XmlAppendNode(XML_Doc, xInstaller, "ElevateExecutable", New XmlBuilder.XmlNodeAttribute("Value", "administrators"), "")
        XmlBuilder.XmlAppendNode(XML_Doc, xInstaller, "UpgradeCode", New XmlBuilder.XmlNodeAttribute("Value", UpgradeCode_engine), "")
        XmlBuilder.XmlAppendNode(XML_Doc, xInstaller, "ProductId", New XmlBuilder.XmlNodeAttribute("Value", ""), "")
        XmlBuilder.XmlAppendNode(XML_Doc, xInstaller, "Manufacturer", AttributeList0, "")
        XmlBuilder.XmlAppendNode(XML_Doc, xInstaller, "ProductVersion", AttributeList0, "")
        XmlBuilder.XmlAppendNode(XML_Doc, xInstaller, "ProductName", AttributeList1, "")

        XmlBuilder.XmlAppendNode(XML_Doc, xInstaller, "Comments", AttributeList0, "")
        XmlBuilder.XmlAppendNode(XML_Doc, xInstaller, "Contact", AttributeList0, "")
        XmlBuilder.XmlAppendNode(XML_Doc, xInstaller, "HelpLink", AttributeList0, "")
        XmlBuilder.XmlAppendNode(XML_Doc, xInstaller, "UpdateLink", AttributeList0, "")
        XmlBuilder.XmlAppendNode(XML_Doc, xInstaller, "AboutLink", AttributeList0, "")

        ' <Installer>...</Installer>
        '*********************************************************************************************
        ' <WrappedInstaller>...</WrappedInstaller>
        Dim xWrappedInstaller = XmlBuilder.XmlAppendNode(XML_Doc, XML_Doc.ChildNodes(1), "WrappedInstaller", "")

        Dim AttributeList2 As New List(Of XmlBuilder.XmlNodeAttribute)
        ' cmdPath still holds the full exe path with its extension, because sfxFilePath was
        ' shortened above.
        AttributeList2.Add(New XmlBuilder.XmlNodeAttribute("FileName", cmdPath))
        AttributeList2.Add(New XmlBuilder.XmlNodeAttribute("SuccessCodes", ""))
        AttributeList2.Add(New XmlBuilder.XmlNodeAttribute("Impersonate", "yes"))
        XmlBuilder.XmlAppendNode(XML_Doc, xWrappedInstaller, "Executable", AttributeList2, "")

        XmlBuilder.XmlAppendNode(XML_Doc, xWrappedInstaller, "ApplicationId", New XmlBuilder.XmlNodeAttribute("Value", AppID_engine), "")

        Dim xWrappedInstaller_Install = XmlBuilder.XmlAppendNode(XML_Doc, xWrappedInstaller, "Install", "")
        Dim xWrappedInstaller_Install_Arguments = XmlBuilder.XmlAppendNode(XML_Doc, xWrappedInstaller_Install, "Arguments", New XmlBuilder.XmlNodeAttribute("Value", ""), "")
        XmlBuilder.XmlAppendNode(XML_Doc, xWrappedInstaller_Install_Arguments, "UILevelNone", New XmlBuilder.XmlNodeAttribute("Value", ""), "")
        XmlBuilder.XmlAppendNode(XML_Doc, xWrappedInstaller_Install_Arguments, "UILevelBasic", New XmlBuilder.XmlNodeAttribute("Value", ""), "")
        XmlBuilder.XmlAppendNode(XML_Doc, xWrappedInstaller_Install_Arguments, "UILevelReduced", New XmlBuilder.XmlNodeAttribute("Value", ""), "")
        XmlBuilder.XmlAppendNode(XML_Doc, xWrappedInstaller_Install_Arguments, "UILevelFull", New XmlBuilder.XmlNodeAttribute("Value", ""), "")

        Dim xWrappedInstaller_Uninstall = XmlBuilder.XmlAppendNode(XML_Doc, xWrappedInstaller, "Uninstall", "")
        Dim xWrappedInstaller_Uninstall_Arguments = XmlBuilder.XmlAppendNode(XML_Doc, xWrappedInstaller_Uninstall, "Arguments", New XmlBuilder.XmlNodeAttribute("Value", ""), "")
        XmlBuilder.XmlAppendNode(XML_Doc, xWrappedInstaller_Uninstall_Arguments, "UILevelNone", New XmlBuilder.XmlNodeAttribute("Value", ""), "")
        XmlBuilder.XmlAppendNode(XML_Doc, xWrappedInstaller_Uninstall_Arguments, "UILevelBasic", New XmlBuilder.XmlNodeAttribute("Value", ""), "")
        XmlBuilder.XmlAppendNode(XML_Doc, xWrappedInstaller_Uninstall_Arguments, "UILevelReduced", New XmlBuilder.XmlNodeAttribute("Value", ""), "")
        XmlBuilder.XmlAppendNode(XML_Doc, xWrappedInstaller_Uninstall_Arguments, "UILevelFull", New XmlBuilder.XmlNodeAttribute("Value", ""), "")


        '*******************************************************************************************
        ' <WrappedInstaller>...</WrappedInstaller>
        XML_Doc.Save(xmlFilePath)

        'BEGIN call EXE
        Dim exePath As String = IO.Path.Combine("C:\NinjaAutoprovAppData\", "MsiWrapperBatch.exe")
        Dim parameters As String = String.Format("config=""{0}""", xmlFilePath)
        ' The wrapper reads its whole job from the config file named in this single argument.
        Dim cmdExeCreated As Boolean = ExecuteCMD(exePath, parameters, cmdMessage)

        ' On a successful start the tool's output is discarded from cmdMessage. The MSI is signed
        ' only when doSignSoftware is set.
        If cmdExeCreated Then
            cmdMessage = ""
            If doSignSoftware Then SignSoftware(msiFilePath)
        End If
        'END call EXE
        Return cmdExeCreated
    End Function

    ''' <summary>
    ''' Fills each entry in place. ParamShort becomes the text after the last backslash, for example
    ''' "\CompilerValue\TAPI" gives "TAPI", and stays unset if ParamLong has no backslash. Value is
    ''' looked up in the line-break separated params text.
    ''' </summary>
    Private Shared Sub SetCompilerParamsValues(ByRef compilerParams As List(Of CompilerParam), params As String)
        For Each lParam As CompilerParam In compilerParams
            If (lParam.ParamLong > "") AndAlso (lParam.ParamLong.IndexOf("\") > -1) Then lParam.ParamShort = lParam.ParamLong.Substring(lParam.ParamLong.LastIndexOf("\") + 1)
            lParam.Value = HelpersAutoprov.Params.GetParamValue(params, lParam.ParamLong, HelpersAutoprov.Params.paramsListDelimiter.LineBreak)
        Next
    End Sub

    ''' <summary>
    ''' Stamps version resources into filePath with an external patcher. Errors from starting the
    ''' patcher are only logged when the config flag is set, and its exit code is not read, so
    ''' callers carry on regardless.
    ''' </summary>
    Public Shared Sub PatchSoftwareInfo(filePath As String, ByVal versionNumber As String, ByVal buildNumber As String, ByVal product As String, ByVal description As String, ByVal title As String)
        Dim langID As String = "1033"
        Dim copyRight As String = String.Format("Copyright © {0} Contoso Voice Systems Inc.", Today.Year)
        Dim company As String = "Contoso Voice Systems Inc."
        ' File and product versions both join the two inputs with a dot, for example "8.5" and
        ' "12" give "8.5.12".
        Dim fileVersion As String = String.Format("{0}.{1}", versionNumber, buildNumber)
        Dim strPV As String = String.Format("{0}.{1}", versionNumber, buildNumber) 'returns false if version number has more than 4 digits
        Dim fullProduct As String = String.Format("{0} {1}", product, versionNumber)

        Dim patcherPath As String = IO.Path.Combine("C:\NinjaAutoprovAppData\", "verpatch.exe")
        Dim patcherArgs As String = """{0}"" {1} /pv {2} /langid {3} /s copyright ""{4}"" /s product ""{5}"" /s desc ""{6}"" /s company ""{7}"" /s title ""{8}"""

        ' Double quotes are removed from the product, description and title because each is
        ' wrapped in quotes in the argument string.
        Dim parameters As String = String.Format(patcherArgs, filePath, fileVersion, strPV, langID, copyRight, Replace(fullProduct, """", ""), Replace(description, """", ""), company, Replace(title, """", ""))

        Dim exPatch As String = ""

        Try
            Dim p As Process = New Process
            Dim o As ProcessStartInfo = New ProcessStartInfo

            o.FileName = patcherPath
            o.Arguments = parameters
            o.UseShellExecute = False
            o.RedirectStandardInput = True
            o.RedirectStandardOutput = True
            o.RedirectStandardError = True

            p.StartInfo = o
            p.Start()
            ' Both streams are drained while it runs, so the patcher cannot stall on a full pipe.
            p.BeginOutputReadLine()
            p.BeginErrorReadLine()
            p.WaitForExit()

            p.Dispose()
            p.Close()

        Catch ex As Exception
            exPatch = ex.Message

            If Config.GetConfig(False).LogSoftwarePatchInfo Then
                'always waits for response
                HelpersAutoprov.Log.SoftwarePatchVersion(exPatch)
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Signs a file with an external signing tool. It uses a certificate file at a fixed path when
    ''' one exists. Otherwise it writes the certificate from resources to a GUID-named temporary
    ''' file and deletes that file after signing. The tool's result is only logged, never returned.
    ''' </summary>
    Public Shared Sub SignSoftware(pathFileToSign As String)
        Dim CodeSigning As String = IO.Path.Combine("C:\NinjaAutoprovAppData\", "commodo_codesigning_2014.pfx")
        Dim certificatePath As String = ""
        Dim certificateIsStatic As Boolean = False

        If (New IO.FileInfo(CodeSigning).Exists) Then
            certificatePath = CodeSigning
            certificateIsStatic = True
        Else
            ' Fetched from resources using the given BufferCryptType, then written out under a
            ' random name so concurrent calls do not share a file.
            Dim fileCertBytes As Byte() = Resources.GetFile("signtool_certificate", True, NinjaTools.BufferCryptType.bctBlowFish)
            Dim certFileName As String = IO.Path.Combine("C:\NinjaAutoprovAppData\", Common.NewGUID(16))
            InOut.BytesToFile("", fileCertBytes, certFileName)
            certificatePath = certFileName
        End If

        Dim certFile As String = String.Format("/f {0}", certificatePath)
        Dim certPassword As String = String.Format("/p {0}", "<CERT_PASSWORD>")
        Dim certGlobalSign As String = String.Format("/t {0}", "http://timestamp.comodoca.com/authenticode")
        Dim signFile As String = pathFileToSign
        Dim exePath As String = IO.Path.Combine("C:\NinjaAutoprovAppData\", "signtool.exe")
        ' Arguments follow the tool's sign verb, with verbose output, certificate file, password
        ' and timestamp server, then the quoted target path.
        Dim parameters As String = String.Format("sign /v {0} {1} {2} ""{3}""", certFile, certPassword, certGlobalSign, signFile)

        Dim cmdMessage = ""
        ExecuteCMD(exePath, parameters, cmdMessage)

        ' Only the temporary certificate is deleted. The fixed certificate file is left in place.
        If Not (certificateIsStatic) Then InOut.DeleteFile(certificatePath)

        If Config.GetConfig(False).LogSoftwareSign Then
            'always waits for response
            HelpersAutoprov.Log.SoftwareSign(cmdMessage)
        End If
    End Sub

    ''' <summary>
    ''' Runs a process and waits for it to exit, returning its combined stdout and stderr text in
    ''' outMessage. The result is True once Start succeeded, even if the process later fails or
    ''' something after Start throws. It is False when the start itself throws, and outMessage then
    ''' holds the exception text.
    ''' </summary>
    Public Shared Function ExecuteCMD(processPath As String, processArgs As String, ByRef outMessage As String) As Boolean
        'also working on asp
        Dim started As Boolean = False
        Try
            Dim cmd As New Process()
            Dim cmdStartInfo As New ProcessStartInfo
            Dim pOutput As IO.StreamReader
            Dim processResponse As String

            cmdStartInfo.FileName = processPath
            cmdStartInfo.Arguments = processArgs
            cmdStartInfo.UseShellExecute = False
            cmdStartInfo.RedirectStandardInput = True
            cmdStartInfo.RedirectStandardOutput = True
            cmdStartInfo.RedirectStandardError = True
            cmd.StartInfo = cmdStartInfo
            started = cmd.Start()

            ' Both streams are read to the end before WaitForExit, the error stream alongside, so
            ' the child cannot stall on a full pipe.
            Dim pError = cmd.StandardError.ReadToEndAsync()
            pOutput = cmd.StandardOutput
            ' Standard output comes first, then standard error, concatenated without a separator.
            processResponse = pOutput.ReadToEnd() & pError.Result

            pOutput.Dispose()
            pOutput.Close()

            cmd.WaitForExit()

            cmd.Dispose()
            cmd.Close()

            ' The message is built only after the process exits, for example "Process started:
            ' true, process response: ...".
            outMessage = String.Format("Process started: {0}, process response: {1}", started.ToString().ToLower(), processResponse)

        Catch ex As Exception
            outMessage = ex.Message
        End Try

        Return started
    End Function
#End Region

End Class
