Imports SolidWorks.Interop.sldworks
Imports SolidWorks.Interop.swconst
Imports SolidWorks.Interop.swpublished
Imports SolidWorks.Interop.sldpropertytab
Imports SolidWorks.Interop.swmotionstudy
Imports SolidWorksTools
Imports SolidWorksTools.File
Imports Microsoft.Win32
Imports System.Runtime.InteropServices
Imports System.Reflection
Imports System.IO
Imports System.Security.AccessControl
Imports System.Xml

<Guid("1864e046-b852-4056-9801-ed3aab2625ee"), ComVisible(True)>
<SwAddin(Description:="DaltaRia Uploader", Title:="QuadeNix", LoadAtStartup:=True)>
Partial Public Class SwAddin
    Implements SolidWorks.Interop.swpublished.SwAddin

#Region "Local Variables"
    ''' <summary>
    ''' Set in ConnectToSW and released and cleared in DisconnectFromSW; every member that calls it
    ''' assumes it is set, so they work only between those two calls.
    ''' </summary>
    Private WithEvents iSwApp As SldWorks
    Dim iCmdMgr As ICommandManager
    Dim addinID As Integer
    ''' <summary>
    ''' Maps each open ModelDoc2 to its DocumentEventHandler. AttachModelDocEventHandler adds
    ''' entries and DetachModelEventHandler removes them. AttachEventsToAllDocuments checks it, so a
    ''' document already present is not given a second handler.
    ''' </summary>
    Dim openDocs As Hashtable
    Dim SwEventPtr As SldWorks

    ''' <summary>
    ''' Built by AddTDP and dropped by RemoveTDP; ShowTDP does nothing while it is Nothing.
    ''' </summary>
    Private ppage As UserTDPage

    ''' <summary>
    ''' CompareIDs checks these item IDs against the IDs the host stored for this group; if they
    ''' differ, AddCommandMgr rebuilds the command group and its tabs.
    ''' </summary>
    Public Const mainCmdGroupID As Integer = 0
    Public Const mainItemID1 As Integer = 0
    Public Const mainItemID2 As Integer = 1

    Dim iBmp As BitmapHandler

    ''' <summary>
    ''' Install root and its bin folder, both ending in a directory separator. AddCommandMgr derives
    ''' them from the add-in's own location; the upload methods fall back to the TS_INST environment
    ''' variable when the tool is not found there. get_TSENV_var reads ts_env.bat only once ts_inst
    ''' is non-empty.
    ''' </summary>
    Dim ts_inst As String
    Dim ts_inst_bin As String
    ''' <summary>
    ''' Tool file name set by TSC_UploadTdpToServer_GetProjectsAndConfigs (.exe when a server URL is
    ''' known, .cmd otherwise) and read by the three list fetchers; TSC_UploadTdpToServer uses a
    ''' local of the same name instead.
    ''' </summary>
    Dim UploadTdpToServer As String
    ''' <summary>
    ''' Folder for the XML lists fetched from the server, set only in
    ''' TSC_UploadTdpToServer_GetProjectsAndConfigs before the fetchers run.
    ''' </summary>
    Dim tsc_temp_dir As String

    ''' <summary>
    ''' Integer flags tested as booleans. A nonzero ReadMotion adds read_motion to the converter
    ''' command; WaitForUpload makes Upload_TDP wait and report the exit code; DeleteTDP removes the
    ''' work folders and passes delete options to the tool; Copy copies an assembly and its
    ''' components before conversion; DebugTS_ENV dumps ts_env.bat into the log once.
    ''' </summary>
    Public Shared TS_TDP_ReadMotion As Integer = 0
    Public Shared TS_TDP_WaitForUpload As Integer = 0
    Public Shared TS_TDP_DeleteTDP As Integer = 1
    Public Shared TS_TDP_Copy As Integer = 1
    Public Shared TS_TDP_DebugTS_ENV As Integer = 1
    ''' <summary>
    ''' Shared, so there is one copy for the whole process and the Shared
    ''' TSC_UploadTdpToServer_PutServer can write them without an instance. URL, email and password
    ''' come from the environment, ts_env.bat or the encrypted settings file. A non-empty
    ''' DiagnosticRequired turns on the debug-only lines of the diagnostic log.
    ''' </summary>
    Public Shared TS_TDP_DefaultFolder As String
    Public Shared TS_TDP_ServerUrl As String
    Public Shared TS_TDP_UserEmail As String
    Public Shared TS_TDP_UserPassword As String
    Public Shared TS_TDP_ProjectId As String
    Public Shared TS_TDP_ConfigId As String
    Public Shared TS_TDP_ProjectDefId As String
    Public Shared TS_TDP_ConfigDefId As String
    Public Shared TS_TDP_UploadType As String
    Public Shared TS_TDP_ConvType As String
    Public Shared TS_TDP_DiagnosticRequired As String
    Public Shared TS_TDP_OutputTypes As String

    ''' <summary>
    ''' diagnostic_file_open is 1 while diagnostic_file holds an open writer and 0 otherwise. The
    ''' write, flush and close calls test it before touching the writer.
    ''' </summary>
    Dim diagnostic_file_open As Integer
    Dim diagnostic_file As StreamWriter

    ''' <summary>
    ''' Start and finish of one TDP_FileSave run, used for the elapsed-time line.
    ''' </summary>
    Dim starttimestamp As DateTime
    Dim finishtimestamp As DateTime
    ''' <summary>
    ''' Appended to the XML list file names, so two host processes sharing one temp folder do not
    ''' read each other's lists.
    ''' </summary>
    Dim ProcID As Integer
#End Region

#Region "Properties"
    ''' <summary>
    ''' SwApp and CmdMgr return Nothing before ConnectToSW runs and after DisconnectFromSW clears
    ''' the fields.
    ''' </summary>
    Public ReadOnly Property SwApp() As SldWorks
        Get
            Return iSwApp
        End Get
    End Property

    Public ReadOnly Property CmdMgr() As ICommandManager
        Get
            Return iCmdMgr
        End Get
    End Property

    Public ReadOnly Property OpenDocumentsTable() As Hashtable
        Get
            Return openDocs
        End Get
    End Property
#End Region

#Region "SolidWorks Registration"
    ''' <summary>
    ''' Runs at COM registration. The key names use the class GUID in braces. The HKLM Addins key
    ''' gets a default value of 0 plus the description and title from the SwAddin attribute, and the
    ''' HKCU AddInsStartup key stores LoadAtStartup as a DWORD.
    ''' </summary>
    <ComRegisterFunction()>
    Public Shared Sub RegisterFunction(ByVal t As Type)
        Dim attributes() As Object
        Dim SWattr As SwAddinAttribute = Nothing
        attributes = System.Attribute.GetCustomAttributes(GetType(SwAddin), GetType(SwAddinAttribute))
        ' If the attribute is missing, SWattr stays Nothing, and the first SWattr access below
        ' raises the NullReferenceException handled by the first Catch.
        If attributes.Length > 0 Then
            SWattr = CType(attributes(0), SwAddinAttribute)
        End If
        ' Errors are reported on the console and in a message box and not rethrown, so
        ' registration itself does not fail.
        Try
            Dim hklm As RegistryKey = Registry.LocalMachine
            Dim hkcu As RegistryKey = Registry.CurrentUser
            Dim keyname As String = "SOFTWARE\SolidWorks\Addins\{" + t.GUID.ToString() + "}"
            Dim addinkey As RegistryKey = hklm.CreateSubKey(keyname)
            addinkey.SetValue(Nothing, 0)
            addinkey.SetValue("Description", SWattr.Description)
            addinkey.SetValue("Title", SWattr.Title)
            keyname = "Software\SolidWorks\AddInsStartup\{" + t.GUID.ToString() + "}"
            hkcu.CreateSubKey(keyname).SetValue(Nothing, SWattr.LoadAtStartup, RegistryValueKind.DWord)
        Catch nl As NullReferenceException
            Console.WriteLine("There was a problem registering this dll: SWattr is null.\n " & nl.Message)
            System.Windows.Forms.MessageBox.Show("There was a problem registering this dll: SWattr is null.\n" & nl.Message)
        Catch ex As Exception
            Console.WriteLine("There was a problem registering this dll: " & ex.Message)
            System.Windows.Forms.MessageBox.Show("There was a problem registering this dll: " & ex.Message)
        End Try
    End Sub

    <ComUnregisterFunction()>
    Public Shared Sub UnregisterFunction(ByVal t As Type)
        ' Deletes the two keys RegisterFunction creates. DeleteSubKey raises when a key is absent,
        ' which lands in the general Catch, so if the first deletion fails the second is not
        ' attempted.
        Try
            Dim hklm As RegistryKey = Registry.LocalMachine
            Dim hkcu As RegistryKey = Registry.CurrentUser
            Dim keyname As String = "SOFTWARE\SolidWorks\Addins\{" + t.GUID.ToString() + "}"
            hklm.DeleteSubKey(keyname)
            keyname = "Software\SolidWorks\AddInsStartup\{" + t.GUID.ToString() + "}"
            hkcu.DeleteSubKey(keyname)
        Catch nl As NullReferenceException
            Console.WriteLine("There was a problem unregistering this dll: SWattr is null.\n " & nl.Message)
            System.Windows.Forms.MessageBox.Show("There was a problem unregistering this dll: SWattr is null.\n" & nl.Message)
        Catch ex As Exception
            Console.WriteLine("There was a problem unregistering this dll: " & ex.Message)
            System.Windows.Forms.MessageBox.Show("There was a problem unregistering this dll: " & ex.Message)
        End Try
    End Sub
#End Region

#Region "SolidWorks Add-in Callbacks"

    ''' <summary>
    '''  Called when the add-in is loaded.
    ''' </summary>
    ''' <param name="ThisSW"></param>
    ''' <param name="Cookie"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function ConnectToSW(ByVal ThisSW As Object, ByVal Cookie As Integer) As Boolean Implements SolidWorks.Interop.swpublished.SwAddin.ConnectToSW
        ' The host passes itself as Object. The cookie identifies this add-in in
        ' SetAddinCallbackInfo, the Save As registrations and GetCommandManager.
        iSwApp = CType(ThisSW, SldWorks)
        addinID = Cookie
        ProcID = System.Diagnostics.Process.GetCurrentProcess().Id

        ' ts_inst is still empty here because AddCommandMgr sets it later, so get_TSENV_var can
        ' only consult the environment variable, not ts_env.bat. Its logging opens the diagnostic
        ' log, which then stays open until a save or unload closes it.
        TS_TDP_DiagnosticRequired = get_TSENV_var("TSC_DEBUG")

        'Setup callbacks
        iSwApp.SetAddinCallbackInfo(0, Me, addinID)

        ' Adds a TDP entry to Save As for parts and assemblies, naming the public method
        ' TDP_FileSave as the callback that receives the chosen file name. DisconnectFromSW
        ' removes the entries with the same arguments.
        iSwApp.AddFileSaveAsItem2(Me.addinID, "TDP_FileSave", "TDP file (*.tdp)", "tdp", CInt(swDocumentTypes_e.swDocPART))

        iSwApp.AddFileSaveAsItem2(Me.addinID, "TDP_FileSave", "TDP file (*.tdp)", "tdp", CInt(swDocumentTypes_e.swDocASSEMBLY))

        'Setup the Command Manager
        iCmdMgr = iSwApp.GetCommandManager(Cookie)
        ' Must follow GetCommandManager because it uses iCmdMgr. It also sets ts_inst, ts_inst_bin
        ' and the upload settings that AddTDP and later saves rely on.
        AddCommandMgr()

        SwEventPtr = iSwApp

        ' Created before AttachEventHandlers, which fills it.
        openDocs = New Hashtable()

        AttachEventHandlers()

        AddTDP()

        ' Runs after AddCommandMgr, so any output types it loaded from the settings file are
        ' cleared at this point.
        TS_TDP_OutputTypes = ""

        ' Precedence for the default upload folder: the TS_TDP_Folder environment variable, then
        ' TS_TDP_DefaultFolder from the environment or ts_env.bat, then Common.
        ' GetEnvironmentVariable returns Nothing for an unset name, and Nothing = "" is True in
        ' VB, so unset and empty both fall through.
        TS_TDP_DefaultFolder = System.Environment.GetEnvironmentVariable("TS_TDP_Folder")

        If TS_TDP_DefaultFolder = "" Then
            TS_TDP_DefaultFolder = get_TSENV_var("TS_TDP_DefaultFolder")
        End If
        If TS_TDP_DefaultFolder = "" Then
            TS_TDP_DefaultFolder = "Common"
        End If

        ConnectToSW = True
    End Function

    ''' <summary>
    '''  Called when the add-in is unloaded.
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function DisconnectFromSW() As Boolean Implements SolidWorks.Interop.swpublished.SwAddin.DisconnectFromSW

        ' Undoes ConnectToSW step by step. The COM releases come last because every earlier step
        ' still calls iSwApp or iCmdMgr.
        iSwApp.RemoveFileSaveAsItem2(Me.addinID, "TDP_FileSave", "TDP file (*.tdp)", "tdp", CInt(swDocumentTypes_e.swDocPART))
        iSwApp.RemoveFileSaveAsItem2(Me.addinID, "TDP_FileSave", "TDP file (*.tdp)", "tdp", CInt(swDocumentTypes_e.swDocASSEMBLY))
        RemoveCommandMgr()

        RemoveTDP()

        DetachEventHandlers()

        ' Closes the log if a save or a lookup left it open.
        Call TSC_UploadTdpToServer_diagnostic_file_close()

        ' ReleaseComObject drops the runtime wrapper's reference at once instead of waiting for
        ' the collector. The two collect-and-wait rounds let finalizers of other wrappers release
        ' theirs before the add-in is unloaded.
        System.Runtime.InteropServices.Marshal.ReleaseComObject(iCmdMgr)
        iCmdMgr = Nothing
        System.Runtime.InteropServices.Marshal.ReleaseComObject(iSwApp)
        iSwApp = Nothing
        GC.Collect()
        GC.WaitForPendingFinalizers()
        GC.Collect()
        GC.WaitForPendingFinalizers()

        DisconnectFromSW = True
    End Function
#End Region

    Public Sub TSC_UploadTdpToServer_diagnostic_file_open()
        Dim diagnostic_file_name As String
        ' One log per day in TEMP: the name ends in an eight-digit year-month-day stamp, and
        ' OpenTextFileWriter with append True adds each save to that day's file.
        diagnostic_file_name = System.Environment.GetEnvironmentVariable("TEMP")
        diagnostic_file_name = diagnostic_file_name & "\\theorem_diagnostic_solidworks_uploader_"
        diagnostic_file_name = diagnostic_file_name & Format(Now, "yyyyMMdd")
        diagnostic_file_name = diagnostic_file_name & ".txt"
        ' The flag is cleared before the attempt, so a failed open leaves it 0 and the next write
        ' tries again.
        diagnostic_file_open = 0
        Try
            diagnostic_file = My.Computer.FileSystem.OpenTextFileWriter(diagnostic_file_name, True)
            diagnostic_file_open = 1
        Catch ex As Exception
            Call iSwApp.SendMsgToUser2("diagnostic_file_name Catch", CInt(swMessageBoxIcon_e.swMbWarning), CInt(swMessageBoxBtn_e.swMbOk))
        End Try


    End Sub

    ''' <summary>
    ''' Opens the log on demand. A non-empty debug argument marks the line as debug-only: it is
    ''' written only when TS_TDP_DiagnosticRequired is non-empty. Lines with an empty debug argument
    ''' are written whenever the log is open. Any text, such as Debug or debug, counts as the
    ''' marker.
    ''' </summary>
    Public Sub TSC_UploadTdpToServer_diagnostic_file_write(ByVal debug As String, ByVal line As String)
        If diagnostic_file_open = 0 Then
            TSC_UploadTdpToServer_diagnostic_file_open()
        End If
        If diagnostic_file_open = 1 Then
            If Not String.IsNullOrEmpty(debug) Then
                If Not String.IsNullOrEmpty(TS_TDP_DiagnosticRequired) Then
                    diagnostic_file.WriteLine(line)
                End If
            Else
                diagnostic_file.WriteLine(line)
            End If
        End If

    End Sub

    ''' <summary>
    ''' Resetting the flag makes the next write reopen the file in append mode.
    ''' </summary>
    Public Sub TSC_UploadTdpToServer_diagnostic_file_close()
        If diagnostic_file_open = 1 Then
            Call diagnostic_file.Close()
            diagnostic_file_open = 0
        End If

    End Sub
    ''' <summary>
    '''  Called from the Save As dialog for the TDP file type.
    ''' </summary>

    Public Sub TDP_FileSave(ByVal sFileName As String)

        ' Builds a work folder named after the .tdp path and copies the source files into it. It
        ' then hands conversion, packaging and upload to TSC_UploadTdpToServer, and finally clears
        ' the folders when TS_TDP_DeleteTDP is set.
        starttimestamp = Now
        ' ParseFilename takes sFileName ByRef and rewrites it in place, so every later use sees
        ' the normalised .tdp path.
        Call ParseFilename(sFileName)

        If diagnostic_file_open = 0 Then
            TSC_UploadTdpToServer_diagnostic_file_open()
        End If

        TSC_UploadTdpToServer_diagnostic_file_write("", "sFileName " & sFileName)

        Dim swDocT As ModelDoc2

        Dim docPathName As String
        Dim searchPos As Integer
        Dim searchPos2 As Integer
        Dim assmFolderOutPathName As String
        Dim partFolderIntOutPathName As String
        Dim pathbackwardslash As String
        Dim docFileName As String
        Dim outputfilename As String
        Dim intermediateFileName As String
        Dim finalFileName As String

        ' The content comes from the active document, not from sFileName, which only names the
        ' output.
        swDocT = iSwApp.ActiveDoc

        If Not swDocT Is Nothing Then
            docPathName = swDocT.GetPathName()
            ' An unsaved document has no path, and the copies below need a file on disk.
            If docPathName = "" Then
                Call TSC_UploadTdpToServer_diagnostic_file_write("", "A brand new document cannot be converted, please save first.")
                Call iSwApp.SendMsgToUser2("A brand new document cannot be converted, please save first.", CInt(swMessageBoxIcon_e.swMbWarning), CInt(swMessageBoxBtn_e.swMbOk))
            Else

                'Get the file name with the .tdp removed
                searchPos = InStrRev(sFileName, ".") - 1
                ' searchPos is one less than the position of the last dot, so Left drops the
                ' extension. For C:\out\Box.tdp the dot is at 11, so Left keeps C:\out\Box.
                ' Ampersands become underscores in the folder name.
                assmFolderOutPathName = Replace(Left(sFileName, searchPos), "&", "_")
                Dim TmpPath As String
                TmpPath = assmFolderOutPathName & System.IO.Path.DirectorySeparatorChar

                Call TSC_UploadTdpToServer_diagnostic_file_write("", "Outputdir " & Chr(34) & TmpPath & Chr(34))
                ' Delete_Directory waits for rmdir to finish, so the existence check below sees
                ' the folder gone and recreates it empty.
                If System.IO.Directory.Exists(TmpPath) Then
                    Delete_Directory(assmFolderOutPathName)
                End If

                If Not System.IO.Directory.Exists(TmpPath) Then
                    Try
                        Call System.IO.Directory.CreateDirectory(TmpPath)
                    Catch ex As Exception
                        Call iSwApp.SendMsgToUser2("Unable to create directory for TDP " & assmFolderOutPathName & ex.Message, CInt(swMessageBoxIcon_e.swMbWarning), CInt(swMessageBoxBtn_e.swMbOk))
                    End Try
                End If

                ' Uploads other than SOURCE keep the copied source files in a sibling
                ' _IntermediateData folder, so the output folder holds only converter results.
                ' SOURCE uses the output folder for both. pathbackwardslash ends with a separator
                ' either way.
                If TS_TDP_UploadType <> "SOURCE" Then
                    partFolderIntOutPathName = assmFolderOutPathName & "_IntermediateData"
                    Call Delete_Directory(partFolderIntOutPathName)
                    pathbackwardslash = partFolderIntOutPathName & System.IO.Path.DirectorySeparatorChar
                    If Not System.IO.Directory.Exists(partFolderIntOutPathName) Then
                        Try
                            Call System.IO.Directory.CreateDirectory(partFolderIntOutPathName)
                        Catch ex As Exception
                            Call iSwApp.SendMsgToUser2("Unable to create directory for TDP " & partFolderIntOutPathName & ex.Message, CInt(swMessageBoxIcon_e.swMbWarning), CInt(swMessageBoxBtn_e.swMbOk))
                        End Try

                    End If
                Else
                    partFolderIntOutPathName = assmFolderOutPathName
                    pathbackwardslash = TmpPath
                End If

                'Get the filename without the path
                searchPos2 = InStrRev(docPathName, System.IO.Path.DirectorySeparatorChar)
                ' For C:\m\Bracket.sldprt the last separator is at 5 of 19 characters, so Right
                ' keeps 14 characters, Bracket.sldprt. The dot is at 8, so outputfilename is
                ' Bracket. with its trailing dot, and appending vwr or jt gives Bracket.vwr or
                ' Bracket.jt.
                searchPos = Len(docPathName) - searchPos2
                docFileName = Right(docPathName, searchPos)
                searchPos = InStrRev(docFileName, ".")
                outputfilename = Left(docFileName, searchPos)
                outputfilename = Replace(outputfilename, "&", "_")


                Dim ModelType = ".sldasm"

                ' Lower-casing makes the match case-insensitive. A hit after the last separator
                ' means the file name itself ends in .sldasm. No hit gives 0, which is never
                ' greater than searchPos2, so the document is then treated as a part.
                searchPos = InStrRev(LCase(docPathName), ModelType)
                Call TSC_UploadTdpToServer_diagnostic_file_write("", "Pos " & searchPos.ToString & " Slash " & searchPos2.ToString)

                ' The top file is copied with a topAssy_ prefix, which keeps it apart from
                ' component files copied by bare name into the same folder.
                intermediateFileName = pathbackwardslash & "topAssy_" & docFileName
                finalFileName = TmpPath & outputfilename & "vwr"
                Dim jt_finalFileName As String = TmpPath & outputfilename & "jt"

                If searchPos > searchPos2 Then
                    'This is an assembly

                    Call TSC_UploadTdpToServer_diagnostic_file_write("", "Active Document is Assembly")
                    ' With copying on, the top assembly and its components go to the intermediate
                    ' folder and the converter reads the copies. Otherwise it reads the original
                    ' document in place.
                    If TS_TDP_Copy Then

                        Call TSC_UploadTdpToServer_diagnostic_file_write("", "CopyFile " & docPathName & " " & intermediateFileName)
                        ' Overwrite is False. The folder was just emptied and recreated, so the
                        ' target is expected not to exist yet.
                        My.Computer.FileSystem.CopyFile(docPathName, intermediateFileName, False)

                        If System.IO.File.Exists(intermediateFileName) Then
                            Call TSC_UploadTdpToServer_diagnostic_file_write("", "Copyied File " & intermediateFileName)
                            Dim swAssy As AssemblyDoc
                            swAssy = swDocT
                            Dim numComps As Integer, vComponents As Object
                            Dim swComp As Component2

                            ' The True argument restricts both calls to top-level components;
                            ' TSC_ProcessAssembly descends into subassemblies itself.
                            numComps = swAssy.GetComponentCount(True)
                            vComponents = swAssy.GetComponents(True)

                            For i = 0 To numComps - 1
                                swComp = vComponents(i)
                                Dim CompFileName = swComp.GetPathName
                                Call TSC_UploadTdpToServer_diagnostic_file_write("", "CompFilePathName " & i.ToString & " " & CompFileName)
                                ' Each component has its own Try, so a failed copy is reported and
                                ' the loop goes on with the next one.
                                Try
                                    Call TSC_ProcessAssembly(pathbackwardslash, swComp)
                                Catch ex As Exception
                                    Call TSC_UploadTdpToServer_diagnostic_file_write("", "Error:  TDP_FileSave Subpart " & CompFileName & ex.Message)
                                    Call iSwApp.SendMsgToUser2("Error: TDP_FileSave Subpart " & CompFileName & ex.Message, CInt(swMessageBoxIcon_e.swMbWarning), CInt(swMessageBoxBtn_e.swMbOk))
                                End Try
                            Next
                            ' Flushing puts everything logged so far on disk before the external
                            ' tools start.
                            If diagnostic_file_open = 1 Then
                                Call diagnostic_file.Flush()
                            End If
                            ' The callee's parameters shift here: the copied top file becomes its
                            ' rootFile, the .vwr path its intermediateFileName and the .jt path
                            ' its finalFileName.
                            Call TSC_UploadTdpToServer(sFileName, assmFolderOutPathName, intermediateFileName, finalFileName, jt_finalFileName)
                        Else
                            Call TSC_UploadTdpToServer_diagnostic_file_write("", "Failed to copy Document")
                            Call iSwApp.SendMsgToUser2("Failed to copy Document", CInt(swMessageBoxIcon_e.swMbWarning), CInt(swMessageBoxBtn_e.swMbOk))
                        End If
                    Else
                        Call TSC_UploadTdpToServer(sFileName, assmFolderOutPathName, docPathName, finalFileName, jt_finalFileName)
                    End If
                Else
                    'Process the part
                    Call TSC_UploadTdpToServer_diagnostic_file_write("", "Active Document is Model")

                    ' Parts are copied whatever TS_TDP_Copy says.
                    Call My.Computer.FileSystem.CopyFile(docPathName, intermediateFileName, False)

                    If System.IO.File.Exists(intermediateFileName) Then
                        Call TSC_UploadTdpToServer(sFileName, assmFolderOutPathName, intermediateFileName, finalFileName, jt_finalFileName)
                    Else
                        Call iSwApp.SendMsgToUser2("Failed to copy Document", CInt(swMessageBoxIcon_e.swMbWarning), CInt(swMessageBoxBtn_e.swMbOk))
                    End If

                End If

                ' In SOURCE mode both names refer to the same folder, so the second call only logs
                ' that the path no longer exists.
                If TS_TDP_DeleteTDP Then
                    Call Delete_Directory(partFolderIntOutPathName)
                    Call Delete_Directory(assmFolderOutPathName)
                End If
            End If
        Else
            Call iSwApp.SendMsgToUser2("No active Document", CInt(swMessageBoxIcon_e.swMbWarning), CInt(swMessageBoxBtn_e.swMbOk))
        End If


        finishtimestamp = Now

        ' The elapsed time is logged, but shown to the user only when diagnostics are on. Closing
        ' the log ends this save's entries, and the next write reopens it.
        Dim result As TimeSpan = finishtimestamp.Subtract(starttimestamp)
        Call TSC_UploadTdpToServer_diagnostic_file_write("", "Elapsed time: " & result.TotalSeconds.ToString("0.000000") & " secs")
        If Not String.IsNullOrEmpty(TS_TDP_DiagnosticRequired) Then
            Call iSwApp.SendMsgToUser2("Elapsed time " & result.TotalSeconds.ToString("0.000000") & " secs", CInt(swMessageBoxIcon_e.swMbInformation), CInt(swMessageBoxBtn_e.swMbOk))
        End If
        Call TSC_UploadTdpToServer_diagnostic_file_close()
    End Sub

    ''' <summary>
    ''' Normalises the Save As name to end in a single .tdp. It drops the last character and then
    ''' three more, and counts the n case-insensitive occurrences of .tdp. It then walks back over
    ''' n\2+1 of them from the end, cuts before the last one reached and appends .tdp.
    ''' </summary>
    Public Sub ParseFilename(ByRef sFileName As String)
        Const FileExt As String = "tdp"
        Dim ss1 As String, ss2 As String
        Dim lPosition As Long, lCount As Long
        Dim iStart As Integer

        ss1 = "." & FileExt

        ' For example, C:\o\Box.tdp.tdp loses one character and then three, giving C:\o\Box.tdp
        ' with one .tdp at position 9. Since n\2 is 0, the backward loop stops after that hit with
        ' iStart at 8, and the result is C:\o\Box plus .tdp.
        sFileName = Trim(Left(sFileName, Len(sFileName) - 1))
        sFileName = Trim(Left(sFileName, Len(sFileName) - Len(FileExt)))
        'say 123.474.test.
        ss2 = LCase(sFileName)
        lCount = 0
        iStart = 1
        Do
            lPosition = InStr(iStart, ss2, LCase(ss1))  'returns 0 or position
            If (lPosition > 0) Then
                lCount = lCount + 1
                iStart = CInt(lPosition + Len(ss1))
            End If
        Loop Until lPosition = 0

        ' Halving the count sets how many occurrences the backward loop steps over. With two, the
        ' first hit lowers lCount to 0 and the loop goes on to the earlier one, so a.tdp.tdp
        ' becomes a.tdp.
        lCount = lCount \ 2  '\ is integer division

        ss2 = LCase(sFileName)
        iStart = -1
        Do
            ' A start of -1 searches from the end. Each hit moves the start to just before it, so
            ' the next search finds the preceding occurrence.
            lPosition = InStrRev(ss2, LCase(ss1), iStart)  'returns 0 or position
            If (lPosition > 0) Then
                lCount = lCount - 1
                iStart = CInt(lPosition - 1)
            End If
        Loop While (lPosition > 0) And (lCount >= 0)

        ' The trimmed name must contain .tdp. With none, iStart stays -1 and Left raises an
        ' ArgumentException for the negative length.
        sFileName = Left(sFileName, iStart) + ss1

    End Sub

    ''' <summary>
    ''' Copies one component file into tmpPath under its bare file name and, for an assembly,
    ''' repeats for each child. The existence check doubles as a visited test: a component used
    ''' several times is copied once and its children are not walked again. Components with the same
    ''' file name from different folders share the first copy made.
    ''' </summary>
    Public Sub TSC_ProcessAssembly(ByVal tmpPath As String, ByVal swComp As Component2)

        Dim docPathName As String = swComp.GetPathName
        Dim searchPos As Integer
        'Get the filename without the path
        searchPos = InStrRev(docPathName, System.IO.Path.DirectorySeparatorChar)
        searchPos = Len(docPathName) - searchPos
        Dim FileName As String = Right(docPathName, searchPos)
        Dim outputfilename As String = tmpPath + FileName

        If Not System.IO.File.Exists(outputfilename) Then
            Call TSC_UploadTdpToServer_diagnostic_file_write("", "CopyFile " & docPathName & " " & outputfilename)
            My.Computer.FileSystem.CopyFile(docPathName, outputfilename, False)
            If Not System.IO.File.Exists(outputfilename) Then
                Call iSwApp.SendMsgToUser2("Failed to copy Document", CInt(swMessageBoxIcon_e.swMbWarning), CInt(swMessageBoxBtn_e.swMbOk))
            End If

            ' searchPos becomes the length of the extension with its dot. For C:\m\Sub.SLDASM the
            ' dot is at 9 of 15 characters, giving 7, so Right yields .SLDASM, which matches after
            ' lower-casing.
            searchPos = Len(docPathName) - InStrRev(docPathName, ".") + 1

            If String.Compare(LCase(Right(FileName, searchPos)), ".sldasm") = 0 Then
                Call TSC_UploadTdpToServer_diagnostic_file_write("", "sldasm " & docPathName)
                Dim newComN As Object
                Dim iChild2 As Long

                ' GetChildren returns the direct children. Each child gets its own Try, so one
                ' failure does not stop its siblings.
                newComN = swComp.GetChildren()
                For iChild2 = 0 To UBound(newComN)
                    Dim childComp As Component2 = newComN(iChild2)
                    'Get the filename without the path
                    Dim subFileName As String = childComp.GetPathName
                    Call TSC_UploadTdpToServer_diagnostic_file_write("", "SubFilePathName " & subFileName)
                    Try
                        Call TSC_ProcessAssembly(tmpPath, childComp)
                    Catch ex As Exception
                        Call TSC_UploadTdpToServer_diagnostic_file_write("", "TSC_ProcessAssembly " & subFileName & ex.Message)
                        Call iSwApp.SendMsgToUser2("TSC_ProcessAssembly " & subFileName & ex.Message, CInt(swMessageBoxIcon_e.swMbWarning), CInt(swMessageBoxBtn_e.swMbOk))
                    End Try
                Next
            End If
        Else
            Call TSC_UploadTdpToServer_diagnostic_file_write("", outputfilename & "Exists")
        End If

    End Sub


    ''' <summary>
    ''' Picks the tool and runs the chain for TS_TDP_UploadType. SOURCE packages rootFile and
    ''' uploads it; empty or INTERMEDIATE converts rootFile to intermediateFileName and packages
    ''' that; JT converts to finalFileName instead. Each step runs only when the one before returned
    ''' True, and any other type value runs nothing.
    ''' </summary>
    Public Sub TSC_UploadTdpToServer(ByVal outputfilename As String, ByVal outputPath As String, ByVal rootFile As String, ByVal intermediateFileName As String, ByVal finalFileName As String)

        Call TSC_UploadTdpToServer_diagnostic_file_write("", "outputfilename " & outputfilename)
        Call TSC_UploadTdpToServer_diagnostic_file_write("", "outputPath     " & outputPath)
        Call TSC_UploadTdpToServer_diagnostic_file_write("", "rootFile       " & rootFile)

        ' ts_inst is set in AddCommandMgr. If it is empty the add-in could not locate itself, so
        ' nothing is attempted.
        If ts_inst = "" Then
            Call TSC_UploadTdpToServer_diagnostic_file_write("", "TS_INST not defined")
            Call iSwApp.SendMsgToUser2("TS_INST not defined", CInt(swMessageBoxIcon_e.swMbWarning), CInt(swMessageBoxBtn_e.swMbOk))
            Return
        End If
        Call TSC_UploadTdpToServer_diagnostic_file_write("", "TS_INST: [" + ts_inst + "]")

        ' Credentials come from the environment or ts_env.bat first. The encrypted settings file
        ' is read only when the URL is still empty, and it then replaces URL, email and password
        ' together.
        If TS_TDP_ServerUrl = "" Then
            TS_TDP_ServerUrl = get_TSENV_var("TS_TDP_ServerUrl")
        End If

        If TS_TDP_UserEmail = "" Then
            TS_TDP_UserEmail = get_TSENV_var("TS_TDP_UserEmail")
        End If
        If TS_TDP_UserPassword = "" Then
            TS_TDP_UserPassword = get_TSENV_var("TS_TDP_UserPassword")
        End If

        If TS_TDP_ServerUrl = "" Then
            Call TSC_UploadTdpToServer_GetServer()
        End If

        Dim UploadTdpToServer As String

        ' Without a URL the .cmd tool is used, otherwise the .exe.
        If TS_TDP_ServerUrl = "" Then
            Call TSC_UploadTdpToServer_diagnostic_file_write("", "TS_TDP_ServerUrl not defined using UploadTdpToServer.cmd")
            UploadTdpToServer = "UploadTdpToServer.cmd"
        Else
            UploadTdpToServer = "UploadTdpToServer.exe"
        End If

        ' If the tool is not next to the add-in, TS_INST is tried: D:\T becomes D:\T\ with bin
        ' folder D:\T\bin\. ts_inst_bin changes only when TS_INST is set.
        If Not System.IO.File.Exists(ts_inst_bin & UploadTdpToServer) Then
            Call TSC_UploadTdpToServer_diagnostic_file_write("", UploadTdpToServer & " not exist")
            ts_inst = System.Environment.GetEnvironmentVariable("TS_INST")
            Call TSC_UploadTdpToServer_diagnostic_file_write("", "ts_inst " & ts_inst)
            If ts_inst = "" Then
                Call TSC_UploadTdpToServer_diagnostic_file_write("", "TS_INST not defined")
            Else
                If InStrRev(ts_inst, "\") <> Len(ts_inst) Then
                    ts_inst = ts_inst & "\"
                End If
                ts_inst_bin = ts_inst & "bin\"
            End If
        End If

        If System.IO.File.Exists(ts_inst_bin & "\" & UploadTdpToServer) Then
            Call TSC_UploadTdpToServer_diagnostic_file_write("", "UploadTdpToServer " & UploadTdpToServer)
            Call TSC_UploadTdpToServer_diagnostic_file_write("", "Upload Type " & TS_TDP_UploadType)

            If TS_TDP_UploadType = "SOURCE" Then
                If Create_TDP(ts_inst_bin, UploadTdpToServer, outputfilename, outputPath, rootFile) Then
                    Call Upload_TDP(ts_inst_bin, UploadTdpToServer, outputfilename, outputPath, rootFile)
                End If
            ElseIf String.IsNullOrEmpty(TS_TDP_UploadType) Or TS_TDP_UploadType = "INTERMEDIATE" Then
                If Run_To_VWR(ts_inst_bin, UploadTdpToServer, outputfilename, outputPath, rootFile, intermediateFileName) Then
                    If Create_TDP(ts_inst_bin, UploadTdpToServer, outputfilename, outputPath, intermediateFileName) Then
                        Call Upload_TDP(ts_inst_bin, UploadTdpToServer, outputfilename, outputPath, intermediateFileName)
                    End If
                End If
            ElseIf TS_TDP_UploadType = "JT" Then
                If Run_To_JT(ts_inst_bin, UploadTdpToServer, outputfilename, outputPath, rootFile, finalFileName) Then
                    If Create_TDP(ts_inst_bin, UploadTdpToServer, outputfilename, outputPath, finalFileName) Then
                        Call Upload_TDP(ts_inst_bin, UploadTdpToServer, outputfilename, outputPath, finalFileName)
                    End If
                End If
            End If

        Else
            Call iSwApp.SendMsgToUser2("Not Exist UploadTdpToServer " & UploadTdpToServer, CInt(swMessageBoxIcon_e.swMbWarning), CInt(swMessageBoxBtn_e.swMbOk))
        End If
    End Sub

    ''' <summary>
    ''' Refreshes the project, config and output-type lists the options page shows. Temp folder,
    ''' install paths, credentials and tool name are resolved as in TSC_UploadTdpToServer, but the
    ''' tool name goes into the field that the three fetchers read.
    ''' </summary>
    Public Sub TSC_UploadTdpToServer_GetProjectsAndConfigs()
        ' get_TSENV_var does not expand a literal %TEMP%, so that value is replaced by looking
        ' TEMP up the same way.
        tsc_temp_dir = get_TSENV_var("TSC_TEMP_DIR")
        If tsc_temp_dir = "%TEMP%" Then
            tsc_temp_dir = get_TSENV_var("TEMP")
        End If

        If ts_inst = "" Then
            Call TSC_UploadTdpToServer_diagnostic_file_write("", "TS_INST not defined")
            Call iSwApp.SendMsgToUser2("TS_INST not defined", CInt(swMessageBoxIcon_e.swMbWarning), CInt(swMessageBoxBtn_e.swMbOk))
            Return
        End If
        Call TSC_UploadTdpToServer_diagnostic_file_write("", "TS_INST: [" + ts_inst + "]")

        Call TSC_UploadTdpToServer_diagnostic_file_write("debug", "GetProjectsAndConfigs TS_TDP_ServerUrl: 1 [" & TS_TDP_ServerUrl & "]")
        If TS_TDP_ServerUrl = "" Then
            TS_TDP_ServerUrl = get_TSENV_var("TS_TDP_ServerUrl")
            Call TSC_UploadTdpToServer_diagnostic_file_write("debug", "GetProjectsAndConfigs TS_TDP_ServerUrl: 1 [" & TS_TDP_ServerUrl & "]")
        End If
        If TS_TDP_UserEmail = "" Then
            TS_TDP_UserEmail = get_TSENV_var("TS_TDP_UserEmail")
        End If
        If TS_TDP_UserPassword = "" Then
            TS_TDP_UserPassword = get_TSENV_var("TS_TDP_UserPassword")
        End If
        If TS_TDP_ServerUrl = "" Then
            Call TSC_UploadTdpToServer_GetServer()
        End If

        Call TSC_UploadTdpToServer_diagnostic_file_write("debug", "GetProjectsAndConfigs TS_TDP_ServerUrl: 3 [" & TS_TDP_ServerUrl & "]")
        If TS_TDP_ServerUrl = "" Then
            Call TSC_UploadTdpToServer_diagnostic_file_write("", "TS_TDP_ServerUrl not defined using UploadTdpToServer.cmd")
            ' Assigns the field, not a local, because GetProjects_TDP, GetConfigs_TDP and
            ' GetOutputTypes_TDP build their commands from it.
            UploadTdpToServer = "UploadTdpToServer.cmd"
        Else
            UploadTdpToServer = "UploadTdpToServer.exe"
        End If

        If Not System.IO.File.Exists(ts_inst_bin & UploadTdpToServer) Then
            Call TSC_UploadTdpToServer_diagnostic_file_write("", UploadTdpToServer & " not exist")
            ts_inst = System.Environment.GetEnvironmentVariable("TS_INST")
            Call TSC_UploadTdpToServer_diagnostic_file_write("", "ts_inst " & ts_inst)

            If ts_inst = "" Then
                Call TSC_UploadTdpToServer_diagnostic_file_write("", "TS_INST not defined")
            Else
                If InStrRev(ts_inst, "\") <> Len(ts_inst) Then
                    ts_inst = ts_inst & "\"
                End If
                ts_inst_bin = ts_inst & "bin\"
            End If
        End If

        If System.IO.File.Exists(ts_inst_bin & "\" & UploadTdpToServer) Then
            ' The lists are fetched only when a URL is known; with the .cmd fallback they keep
            ' their earlier contents.
            If TS_TDP_ServerUrl <> "" Then
                Call TSC_UploadTdpToServer_diagnostic_file_write("", "UploadTdpToServer " & UploadTdpToServer)
                Call TSC_UploadTdpToServer_diagnostic_file_write("", "Upload Type " & TS_TDP_UploadType)
                ' Each fetcher clears and refills its shared UserTDPage lists, so afterwards they
                ' reflect only this call.
                Call GetProjects_TDP()
                Call GetConfigs_TDP()
                Call GetOutputTypes_TDP()
            End If
        Else
            Call iSwApp.SendMsgToUser2("Not Exist UploadTdpToServer " & UploadTdpToServer, CInt(swMessageBoxIcon_e.swMbWarning), CInt(swMessageBoxBtn_e.swMbOk))

        End If
    End Sub

    ''' <summary>
    ''' Reads the file that TSC_UploadTdpToServer_PutServer writes: one Base64 line per value, each
    ''' encrypted separately. The order is URL, email, password, project ID, config ID, output
    ''' types. Both sides must use the same key string and the same order.
    ''' </summary>
    Public Sub TSC_UploadTdpToServer_GetServer()
        Dim settings_file_name As String
        settings_file_name = System.Environment.GetEnvironmentVariable("APPDATA") + "\theorem\TSC_TDP_SolidWorks.config"

        If System.IO.File.Exists(settings_file_name) Then
            Dim settings_file As StreamReader = Nothing
            Try
                settings_file = My.Computer.FileSystem.OpenTextFileReader(settings_file_name)

                Dim setting As String

                ' The first three lines are required. A missing or unreadable one jumps to the
                ' outer Catch, which closes the file and logs the failure, while values decrypted
                ' before it keep their new contents.
                Dim encryptor As Simple3Des = New Simple3Des("TSC_TDP_SolidWorks")

                ' Decrypt the data and store in a string by calling the Decrypt().
                ' function.
                TS_TDP_ServerUrl = encryptor.DecryptData(settings_file.ReadLine())
                TS_TDP_UserEmail = encryptor.DecryptData(settings_file.ReadLine())
                TS_TDP_UserPassword = encryptor.DecryptData(settings_file.ReadLine())
                ' The last three lines are optional. Empty values leave the current settings
                ' alone, and any failure resets only the output types. At end of file ReadLine
                ' returns Nothing, which FromBase64String rejects.
                Try
                    setting = encryptor.DecryptData(settings_file.ReadLine())
                    If setting <> "" Then
                        TS_TDP_ProjectId = setting
                    End If
                    setting = encryptor.DecryptData(settings_file.ReadLine())
                    If setting <> "" Then
                        TS_TDP_ConfigId = setting
                    End If
                    setting = encryptor.DecryptData(settings_file.ReadLine())
                    If setting <> "" Then
                        TS_TDP_OutputTypes = setting
                    End If
                Catch
                    TS_TDP_OutputTypes = ""
                End Try

                Call settings_file.Close()
                Call TSC_UploadTdpToServer_diagnostic_file_write("Debug", "TS_TDP_ServerUrl : " & settings_file_name & " : " & TS_TDP_ServerUrl)

            Catch
                If settings_file IsNot Nothing Then settings_file.Close()
                Call TSC_UploadTdpToServer_diagnostic_file_write("", "Failed to read " & settings_file_name)
            End Try
        End If

    End Sub

    ''' <summary>
    ''' Shared, since it touches only Shared settings. Overwrites the file (append False) with the
    ''' six lines GetServer expects.
    ''' </summary>
    Public Shared Sub TSC_UploadTdpToServer_PutServer()
        Dim settings_file_name As String
        Dim settings_file As StreamWriter = Nothing

        Dim encryptor As Simple3Des = New Simple3Des("TSC_TDP_SolidWorks")

        settings_file_name = System.Environment.GetEnvironmentVariable("APPDATA") + "\theorem\TSC_TDP_SolidWorks.config"
        Try

            settings_file = My.Computer.FileSystem.OpenTextFileWriter(settings_file_name, False)

            settings_file.WriteLine(encryptor.EncryptData(TS_TDP_ServerUrl))
            settings_file.WriteLine(encryptor.EncryptData(TS_TDP_UserEmail))
            settings_file.WriteLine(encryptor.EncryptData(TS_TDP_UserPassword))
            ' A missing ID is written as an encrypted empty string, so the line count stays at
            ' six; GetServer skips empty values when reading.
            If TS_TDP_ProjectId IsNot Nothing Then
                settings_file.WriteLine(encryptor.EncryptData(TS_TDP_ProjectId))
            Else
                settings_file.WriteLine(encryptor.EncryptData(""))
            End If
            If TS_TDP_ConfigId IsNot Nothing Then
                settings_file.WriteLine(encryptor.EncryptData(TS_TDP_ConfigId))
            Else
                settings_file.WriteLine(encryptor.EncryptData(""))
            End If
            settings_file.WriteLine(encryptor.EncryptData(TS_TDP_OutputTypes))
            settings_file.Close()

        Catch ex As Exception
            ' The writer is closed and the error is dropped, so the caller is not told that the
            ' save failed.
            If settings_file IsNot Nothing Then settings_file.Close()
        End Try

    End Sub

#Region "CommandManager"
    ''' <summary>
    '''  Add the menu and toolbar command for the options dialog.
    ''' </summary>
    Public Sub AddCommandMgr()
        ''Needed for the Toolbar
        Dim iCmdGroup As ICommandGroup
        ' Created once and disposed in RemoveCommandMgr.
        If iBmp Is Nothing Then
            iBmp = New BitmapHandler()
        End If
        Dim Title As String = "DaltaRia"
        Dim ToolTip As String = "Solidworks to DaltaRia Uploader"
        Dim docTypes() As Integer = {swDocumentTypes_e.swDocASSEMBLY, _
                                     swDocumentTypes_e.swDocDRAWING, _
                                     swDocumentTypes_e.swDocPART}

        Dim rVal As Integer
        Call TSC_UploadTdpToServer_diagnostic_file_write("Debug", "AddCommandMgr")

        ' Turns the assembly's CodeBase URI into a local path, decoding escapes such as %20, and
        ' GetFullPath normalises the result.
        ts_inst = System.Reflection.Assembly.GetExecutingAssembly.CodeBase
        ts_inst = New Uri(ts_inst).AbsolutePath
        ts_inst = Uri.UnescapeDataString(ts_inst)
        ts_inst = System.IO.Path.GetFullPath(ts_inst)

        If ts_inst <> "" Then
            Dim Posn As Integer
            ' C:\A\bin\x.dll has its last separator at 9, so ts_inst_bin is C:\A\bin\. Dropping
            ' that separator leaves C:\A\bin, whose last separator is at 5, so ts_inst is C:\A\.
            Posn = InStrRev(ts_inst, System.IO.Path.DirectorySeparatorChar)
            ts_inst_bin = Left(ts_inst, Posn)
            ts_inst = Left(ts_inst, Posn - 1)
            Posn = InStrRev(ts_inst, System.IO.Path.DirectorySeparatorChar)
            ts_inst = Left(ts_inst, Posn)

            ' Only when no URL is set yet: email and password are read with it, and the settings
            ' file is the last resort.
            If TS_TDP_ServerUrl = "" Then
                TS_TDP_ServerUrl = get_TSENV_var("TS_TDP_ServerUrl")
                Call TSC_UploadTdpToServer_diagnostic_file_write("Debug", "TS_TDP_ServerUrl : " & TS_TDP_ServerUrl)
                TS_TDP_UserEmail = get_TSENV_var("TS_TDP_UserEmail")
                TS_TDP_UserPassword = get_TSENV_var("TS_TDP_UserPassword")

                If TS_TDP_ServerUrl = "" Then
                    Call TSC_UploadTdpToServer_GetServer()
                End If

            End If

            ' Read here because ts_inst is now set, so ts_env.bat can supply these values.
            TS_TDP_UploadType = get_TSENV_var("TS_TDP_UploadType")
            TS_TDP_ConvType = get_TSENV_var("TS_TDP_ConvType")
        End If

        Dim iMainAssembly As Assembly
        Dim bResult As Boolean
        Dim iCmdID As Object


        iMainAssembly = System.Reflection.Assembly.GetAssembly(Me.GetType())

        Dim CreateCmdFail As Boolean = False

        ' Returns True when the host has stored IDs for this group, placing them in iCmdID. A
        ' mismatch with the current item IDs sets CreateCmdFail, which is passed to
        ' CreateCommandGroup2 and forces the tabs to be rebuilt.
        bResult = iCmdMgr.GetGroupDataFromRegistry(mainCmdGroupID, iCmdID)
        Dim registeredIDs(1) As Integer
        registeredIDs(0) = mainItemID1
        registeredIDs(1) = mainItemID2

        If bResult Then
            If Not CompareIDs(iCmdID, registeredIDs) Then
                CreateCmdFail = True
            End If
        End If

        ' Position -1 leaves placement to the host; rVal receives the creation status.
        iCmdGroup = iCmdMgr.CreateCommandGroup2(mainCmdGroupID, Title, ToolTip, "", -1, CreateCmdFail, rVal)

        ' Or, unlike OrElse, evaluates both sides; neither side has side effects, so the result is
        ' the same.
        If iCmdGroup Is Nothing Or iMainAssembly Is Nothing Then
            Throw New NullReferenceException()
        End If
        iCmdGroup.LargeMainIcon = iBmp.CreateFileFromResourceBitmap("QuadeNix.idr_mainTheorem_32.bmp", iMainAssembly)
        iCmdGroup.SmallMainIcon = iBmp.CreateFileFromResourceBitmap("QuadeNix.idr_mainTheorem_16.bmp", iMainAssembly)

        Dim menuToolbarOption As Integer = CInt(swCommandItemType_e.swMenuItem) Or CInt(swCommandItemType_e.swToolbarItem)

        ' ShowTDP and TMPEnable are callback names resolved on the object given to
        ' SetAddinCallbackInfo, so they must match public methods of those names. The returned
        ' index gives the command ID used for the tab below.
        Dim cmdIndex0 As Integer = iCmdGroup.AddCommandItem2("SW->DaltaRia Options", -1, "SW->DaltaRia Options", "SW->DaltaRia Options", 0, "ShowTDP", "TMPEnable", 0, menuToolbarOption)
        iCmdGroup.HasToolbar = True
        iCmdGroup.HasMenu = True
        ' Activated after the items are added and the toolbar and menu flags are set.
        iCmdGroup.Activate()

        ''Add the created group to the Command Manager per workframe
        Dim cmdTab As ICommandTab


        Dim docType As Integer
        For Each docType In docTypes
            Dim cmdTabBox As ICommandTabBox
            Dim cmdIDs(0) As Integer
            Dim TextType(0) As Integer

            cmdTab = iCmdMgr.GetCommandTab(docType, Title)

            ' Reads as (tab exists And Not bResult) Or CreateCmdFail. An existing tab is removed
            ' when the host has no stored group data or the IDs changed, and a fresh one is built
            ' below.
            If Not cmdTab Is Nothing And Not bResult Or CreateCmdFail Then
                iCmdMgr.RemoveCommandTab(cmdTab)
                cmdTab = Nothing
            End If

            ' A new tab gets two boxes: the first holds the group's toolbar as one button, and the
            ' second holds the options command followed by a separator.
            If cmdTab Is Nothing Then
                cmdTab = iCmdMgr.AddCommandTab(docType, Title)

                cmdTabBox = cmdTab.AddCommandTabBox()

                cmdIDs(0) = iCmdGroup.ToolbarId
                TextType(0) = CInt(swCommandTabButtonTextDisplay_e.swCommandTabButton_TextHorizontal)


                cmdTabBox.AddCommands(cmdIDs, TextType)


                'Add 2nd command group
                Dim cmdTabBox2 As ICommandTabBox = cmdTab.AddCommandTabBox()
                Dim cmdIDs1(0) As Integer
                Dim TextType1(0) As Integer

                cmdIDs1(0) = iCmdGroup.CommandID(cmdIndex0)
                TextType1(0) = CInt(swCommandTabButtonTextDisplay_e.swCommandTabButton_TextHorizontal)
                cmdTabBox2.AddCommands(cmdIDs1, TextType1)

                cmdTab.AddSeparator(cmdTabBox2, cmdIDs1(0))
            End If
        Next docType
        iMainAssembly = Nothing
    End Sub

    ''' <summary>
    '''  Remove the Popup menu options for the commands.
    ''' </summary>
    Public Sub RemoveCommandMgr()
        ' Any failure is ignored so that unloading carries on.
        Try
            iBmp.Dispose()

            iCmdMgr.RemoveCommandGroup(mainCmdGroupID)

        Catch e As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Creates the options page once ts_inst and the settings are in place. Neither AddTDP nor
    ''' RemoveTDP sets its return value, so both return False.
    ''' </summary>
    Public Function AddTDP() As Boolean
        ppage = New UserTDPage()
        ppage.Init(Me.iSwApp, Me)
    End Function
    Public Function RemoveTDP() As Boolean
        ppage = Nothing
    End Function

    ''' <summary>
    ''' Copying into lists lets the sort leave the caller's arrays unchanged. Stored {1, 0} and
    ''' add-in {0, 1} both sort to {0, 1} and compare equal, and a different count returns False at
    ''' once.
    ''' </summary>
    Public Function CompareIDs(ByVal storedIDs As Integer(), ByVal addinIDs As Integer()) As Boolean
        'See if the add-in is in the same number of groups and
        'the same groups when the active command tab changes
        Dim storedList As New List(Of Integer)(storedIDs)
        Dim addinList As New List(Of Integer)(addinIDs)
        'Sort so the comparison does not depend on the order of the IDs
        addinList.Sort()
        storedList.Sort()

        If addinList.Count <> storedList.Count Then
            Return False
        End If

        For i As Integer = 0 To addinList.Count - 1
            If addinList.Item(i) <> storedList.Item(i) Then
                Return False
            End If
        Next

        Return True
    End Function

    ''' <summary>
    ''' Runs the VWR conversion script through cmd and reports success only by whether the output
    ''' file exists afterwards.
    ''' </summary>
    Public Function Run_To_VWR(ByVal ts_inst_bin As String, ByVal UploadTdpToServer As String, ByVal outputfilename As String, ByVal outputPath As String, ByVal rootFile As String, ByVal intermediateFileName As String) As Boolean
        Run_To_VWR = False

        Dim ToVWR_FileName As String
        ToVWR_FileName = "solidworks_vwr.cmd"

        If System.IO.File.Exists(ts_inst_bin & ToVWR_FileName) Then
            Dim command_line As String
            command_line = ""
            ' Builds /C ""<bin>solidworks_vwr.cmd" "<root>" "<output>" <ConvType>", with
            ' read_motion before the final quote when the flag is set. cmd /C strips the outer
            ' pair of quotes, leaving each path quoted so that spaces survive.
            command_line = command_line & "/C """""
            command_line = command_line & ts_inst_bin
            command_line = command_line & ToVWR_FileName
            command_line = command_line & """ """
            command_line = command_line & rootFile
            command_line = command_line & """ """
            command_line = command_line & intermediateFileName
            command_line = command_line & """ " & TS_TDP_ConvType
            If TS_TDP_ReadMotion Then
                command_line = command_line & " read_motion "
            End If
            command_line = command_line & """ "

            Call TSC_UploadTdpToServer_diagnostic_file_write("", "Run_To_VWR command_line: " & command_line)

            If diagnostic_file_open = 1 Then
                Call diagnostic_file.Flush()
            End If

            Dim theProc As New Process
            Try

                theProc.StartInfo.UseShellExecute = False
                theProc.StartInfo.FileName = "cmd.exe"
                theProc.StartInfo.Arguments = command_line
                theProc.StartInfo.WorkingDirectory = ts_inst_bin
                theProc.Start()
                ' WaitForExit blocks until the script ends, so the existence check below sees its
                ' final output.
                theProc.WaitForExit()
                Call TSC_UploadTdpToServer_diagnostic_file_write("", "Run_To_VWR WaitForExit")
                If diagnostic_file_open = 1 Then
                    Call diagnostic_file.Flush()
                End If
                If System.IO.File.Exists(intermediateFileName) Then
                    Run_To_VWR = True
                End If
            Catch ex As Exception
                Call iSwApp.SendMsgToUser2("Run_To_VWR Run_To_VWR " & theProc.StartInfo.WorkingDirectory & theProc.StartInfo.FileName & " - " & ex.Message, CInt(swMessageBoxIcon_e.swMbWarning), CInt(swMessageBoxBtn_e.swMbOk))
            End Try

        Else
            Call iSwApp.SendMsgToUser2("Run_To_VWR Cant find " & ts_inst_bin & ToVWR_FileName, CInt(swMessageBoxIcon_e.swMbWarning), CInt(swMessageBoxBtn_e.swMbOk))
        End If

    End Function

    ''' <summary>
    ''' Same command shape as Run_To_VWR, using solidworks_jt.cmd. read_motion is added only when
    ''' the flag is set and the active document reports at least one motion study.
    ''' </summary>
    Public Function Run_To_JT(ByVal ts_inst_bin As String, ByVal UploadTdpToServer As String, ByVal outputfilename As String, ByVal outputPath As String, ByVal rootFile As String, ByVal finalFileName As String) As Boolean
        Run_To_JT = False
        Dim ToJT_FileName As String
        ToJT_FileName = "solidworks_jt.cmd"

        If System.IO.File.Exists(ts_inst_bin & ToJT_FileName) Then
            Dim command_line As String
            command_line = ""
            command_line = command_line & "/C """""
            command_line = command_line & ts_inst_bin
            command_line = command_line & ToJT_FileName
            command_line = command_line & """ """
            command_line = command_line & rootFile
            command_line = command_line & """ """
            command_line = command_line & finalFileName
            command_line = command_line & """ " & TS_TDP_ConvType

            If TS_TDP_ReadMotion Then
                Dim MotionStudy As MotionStudyManager
                ' Uses the active document, which must still be the one being saved. With no
                ' motion study manager, a warning is shown and the command goes on without
                ' read_motion.
                Dim swModel As ModelDoc2 = iSwApp.ActiveDoc
                MotionStudy = swModel.Extension.GetMotionStudyManager()
                If MotionStudy Is Nothing Then
                    Call iSwApp.SendMsgToUser2("unable to access MotionStudyManager", CInt(swMessageBoxIcon_e.swMbWarning), CInt(swMessageBoxBtn_e.swMbOk))
                    Call TSC_UploadTdpToServer_diagnostic_file_write("", "MotionStudyManager not available")
                Else
                    Dim numstudies As Integer
                    numstudies = MotionStudy.GetMotionStudyCount()
                    If numstudies > 0 Then
                        Dim m_studyNames As Object
                        m_studyNames = MotionStudy.GetMotionStudyNames()
                        command_line = command_line & " read_motion "
                    Else
                        Call iSwApp.SendMsgToUser2("No motion studies", CInt(swMessageBoxIcon_e.swMbWarning), CInt(swMessageBoxBtn_e.swMbOk))
                    End If
                End If
            End If
            command_line = command_line & """ "

            Call TSC_UploadTdpToServer_diagnostic_file_write("", "Run_To_JT command_line: " & command_line)

            If diagnostic_file_open = 1 Then
                Call diagnostic_file.Flush()
            End If
            Dim theProc As New Process
            Try
                theProc.StartInfo.UseShellExecute = False
                theProc.StartInfo.FileName = "cmd.exe"
                theProc.StartInfo.Arguments = command_line
                theProc.StartInfo.WorkingDirectory = ts_inst_bin
                theProc.Start()
                theProc.WaitForExit()
                Call TSC_UploadTdpToServer_diagnostic_file_write("", "Run_To_JT WaitForExit")
                If diagnostic_file_open = 1 Then
                    Call diagnostic_file.Flush()
                End If
                If System.IO.File.Exists(finalFileName) Then
                    Run_To_JT = True
                End If
            Catch ex As Exception
                Call iSwApp.SendMsgToUser2("Run_To_JT " & theProc.StartInfo.WorkingDirectory & theProc.StartInfo.FileName & " - " & ex.Message, CInt(swMessageBoxIcon_e.swMbWarning), CInt(swMessageBoxBtn_e.swMbOk))
            End Try

        Else
            Call iSwApp.SendMsgToUser2("Run_To_JT Cant find " & ts_inst_bin & ToJT_FileName, CInt(swMessageBoxIcon_e.swMbWarning), CInt(swMessageBoxBtn_e.swMbOk))
        End If

    End Function

    ''' <summary>
    ''' Removes a folder tree with rmdir /S /Q under cmd. The path is quoted only when it contains a
    ''' space, giving /C "rmdir /S /Q "C:\My Out\Box"" for C:\My Out\Box. Returns True once cmd has
    ''' run, whatever rmdir did, and False when the path is missing or cmd could not start.
    ''' </summary>
    Public Function Delete_Directory(ByVal Path As String) As Boolean
        Dim command_line As String
        Delete_Directory = False

        If System.IO.Directory.Exists(Path) Then
            command_line = "/C ""rmdir /S /Q "
            If InStr(Path, " ") > 0 Then
                command_line = command_line & """"
                command_line = command_line & Path
                command_line = command_line & """"
            Else
                command_line = command_line & Path
            End If
            command_line = command_line & """"
            Dim theProc As New Process
            Try
                theProc.StartInfo.UseShellExecute = False
                theProc.StartInfo.FileName = "cmd.exe"
                theProc.StartInfo.Arguments = command_line
                theProc.StartInfo.WorkingDirectory = ts_inst_bin
                theProc.Start()
                theProc.WaitForExit()
                Call TSC_UploadTdpToServer_diagnostic_file_write("", "call cmd " & command_line)
                If diagnostic_file_open = 1 Then
                    Call diagnostic_file.Flush()
                End If
                Delete_Directory = True


            Catch ex As Exception
                Call iSwApp.SendMsgToUser2("Delete_Directory " & command_line & ex.Message, CInt(swMessageBoxIcon_e.swMbWarning), CInt(swMessageBoxBtn_e.swMbOk))
            End Try
        Else
            Call TSC_UploadTdpToServer_diagnostic_file_write("", "Path Doesnt exist " & Path)
        End If
    End Function

    ''' <summary>
    ''' Packages a folder with the tool's createtdp command: /C ""&lt;tool&gt;" createtdp
    ''' "&lt;tdp&gt;" "&lt;folder&gt;" rootfile "&lt;root&gt;" deleterootfolder " when
    ''' TS_TDP_DeleteTDP is set, or ending in two quotes after the root otherwise.
    ''' </summary>
    Public Function Create_TDP(ByVal ts_inst_bin As String, ByVal UploadTdpToServer As String, ByVal outputfilename As String, ByVal outputPath As String, ByVal rootFile As String) As Boolean
        Dim command_line As String
        Create_TDP = False

        command_line = ""
        command_line = command_line & "/C """""
        command_line = command_line & ts_inst_bin
        command_line = command_line & UploadTdpToServer
        command_line = command_line & """ createtdp """
        command_line = command_line & outputfilename
        command_line = command_line & """ """
        command_line = command_line & outputPath
        command_line = command_line & """ rootfile """
        command_line = command_line & rootFile
        If TS_TDP_DeleteTDP Then
            command_line = command_line & """ deleterootfolder """
        Else
            command_line = command_line & """"""
        End If
        Call TSC_UploadTdpToServer_diagnostic_file_write("", "command_line: " & command_line)
        If diagnostic_file_open = 1 Then
            Call diagnostic_file.Flush()
        End If

        Dim theProc As New Process
        Try
            theProc.StartInfo.UseShellExecute = False
            theProc.StartInfo.FileName = "cmd.exe"
            theProc.StartInfo.Arguments = command_line
            theProc.StartInfo.WorkingDirectory = ts_inst_bin
            theProc.Start()
            theProc.WaitForExit()
            Call TSC_UploadTdpToServer_diagnostic_file_write("", "Create_TDP WaitForExit")
            If diagnostic_file_open = 1 Then
                Call diagnostic_file.Flush()
            End If

            ' True means the tool ran, not that the .tdp was written; Upload_TDP checks for the
            ' file itself.
            Create_TDP = True
        Catch ex As Exception
            Call iSwApp.SendMsgToUser2("createtdp " & theProc.StartInfo.WorkingDirectory & theProc.StartInfo.FileName & " - " & ex.Message, CInt(swMessageBoxIcon_e.swMbWarning), CInt(swMessageBoxBtn_e.swMbOk))
        End Try
    End Function

    ''' <summary>
    ''' Does nothing when the .tdp is missing. command_line carries the real password, while
    ''' command_line_print is built alongside with ******** in its place and is the only one written
    ''' to the log.
    ''' </summary>
    Public Function Upload_TDP(ByVal ts_inst_bin As String, ByVal UploadTdpToServer As String, ByVal outputfilename As String, ByVal outputPath As String, ByVal rootFile As String) As Boolean
        Dim command_line As String
        Dim command_line_print As String
        Upload_TDP = False
        command_line = ""
        If System.IO.File.Exists(outputfilename) Then
            command_line = ""
            command_line = command_line & "/C """""
            command_line = command_line & ts_inst_bin
            command_line = command_line & UploadTdpToServer
            command_line = command_line & """ uploadtdp """
            command_line = command_line & outputfilename
            command_line = command_line & """ """
            command_line = command_line & TS_TDP_ServerUrl
            command_line = command_line & """ "

            command_line_print = command_line

            If TS_TDP_UserEmail <> "" Then
                command_line_print = command_line_print & """"
                command_line_print = command_line_print & TS_TDP_UserEmail
                command_line_print = command_line_print & """ "


                command_line = command_line & """"
                command_line = command_line & TS_TDP_UserEmail
                command_line = command_line & """ "
            End If
            If TS_TDP_UserPassword <> "" Then
                command_line_print = command_line_print & """"
                command_line_print = command_line_print & "********"
                command_line_print = command_line_print & """"

                command_line = command_line & """"
                command_line = command_line & TS_TDP_UserPassword
                command_line = command_line & """"
            End If

            Dim project As String
            project = ""

            ' The stored ID is looked up in UserTDPage.TS_TDP_ProjectID, and its name is read at
            ' the same index from TS_TDP_ProjectName, which GetProjects_TDP keeps parallel. A name
            ' of Common sends Common, a name containing @ sends Self, and any other name sends the
            ' ID. An unknown or missing ID sends TS_TDP_DefaultFolder.
            If Not TS_TDP_ProjectId Is Nothing Then
                Dim Id As Integer
                Id = UserTDPage.TS_TDP_ProjectID.FindIndex(Function(value) value = TS_TDP_ProjectId)

                If Id >= 0 Then
                    If UserTDPage.TS_TDP_ProjectName.Item(Id) = "Common" Then
                        project = UserTDPage.TS_TDP_ProjectName.Item(Id)
                    ElseIf UserTDPage.TS_TDP_ProjectName.Item(Id).IndexOf("@") >= 0 Then
                        project = "Self"
                    Else
                        project = TS_TDP_ProjectId
                    End If
                Else
                    project = TS_TDP_DefaultFolder
                End If

            Else
                Call TSC_UploadTdpToServer_diagnostic_file_write("", "TS_TDP_ProjectId not defined defaulting to " & TS_TDP_DefaultFolder)
                project = TS_TDP_DefaultFolder
            End If

            ' Self and Common go as a bare quoted word; anything else follows the word Project,
            ' e.g. Project "42" config "7".
            If project = "Self" Or project = "Common" Then
                command_line = command_line & " """
                command_line = command_line & project

                command_line_print = command_line_print & " """
                command_line_print = command_line_print & project
            Else
                command_line = command_line & " Project """
                command_line = command_line & project

                command_line_print = command_line_print & " Project """
                command_line_print = command_line_print & project
            End If

            If Not TS_TDP_ConfigId Is Nothing Then
                command_line = command_line & """ config """
                command_line = command_line & TS_TDP_ConfigId

                command_line_print = command_line_print & """ config """
                command_line_print = command_line_print & TS_TDP_ConfigId
            End If
            command_line = command_line & """"
            command_line_print = command_line_print & """"

            ' The output types string is appended as it stands after the closing quote, so it must
            ' carry its own spacing and quoting.
            command_line = command_line & TS_TDP_OutputTypes
            command_line_print = command_line_print & TS_TDP_OutputTypes

            If TS_TDP_DeleteTDP Then
                command_line = command_line & " deletetdp "
                command_line_print = command_line_print & " deletetdp "
            End If
            command_line = command_line & """"
            command_line_print = command_line_print & """"

            Dim theProc As New Process
            Try

                theProc.StartInfo.UseShellExecute = False
                theProc.StartInfo.FileName = "cmd.exe"
                theProc.StartInfo.Arguments = command_line
                theProc.StartInfo.WorkingDirectory = ts_inst_bin
                Call TSC_UploadTdpToServer_diagnostic_file_write("", "command_line: " & command_line_print)
                If diagnostic_file_open = 1 Then
                    Call diagnostic_file.Flush()
                End If
                theProc.Start()
                ' With TS_TDP_WaitForUpload set, the user is told success for exit code 0 and
                ' failure otherwise. Without it, the upload runs on after this method returns, and
                ' True means only that it started.
                If TS_TDP_WaitForUpload Then
                    theProc.WaitForExit()
                    If theProc.ExitCode = 0 Then
                        Call iSwApp.SendMsgToUser2("uploadtdp " & outputfilename & " - Successful", CInt(swMessageBoxIcon_e.swMbInformation), CInt(swMessageBoxBtn_e.swMbOk))
                    Else
                        Call iSwApp.SendMsgToUser2("uploadtdp " & outputfilename & " - Failed", CInt(swMessageBoxIcon_e.swMbWarning), CInt(swMessageBoxBtn_e.swMbOk))
                    End If
                End If
                Upload_TDP = True
            Catch ex As Exception
                Call iSwApp.SendMsgToUser2("uploadtdp " & outputfilename & " - " & ex.Message, CInt(swMessageBoxIcon_e.swMbWarning), CInt(swMessageBoxBtn_e.swMbOk))
            End Try
        End If

    End Function

    ''' <summary>
    ''' Clears the shared project lists first, so when only one of email and password is set,
    ''' nothing is fetched and the lists stay empty.
    ''' </summary>
    Public Function GetProjects_TDP() As Boolean
        UserTDPage.TS_TDP_ProjectID.Clear()
        UserTDPage.TS_TDP_ProjectName.Clear()
        UserTDPage.TS_TDP_ProjectDescription.Clear()
        If (TS_TDP_UserEmail <> "" And TS_TDP_UserPassword <> "") Or (TS_TDP_UserEmail = "" And TS_TDP_UserPassword = "") Then

            Dim outputfilename As String
            outputfilename = tsc_temp_dir
            ' The list file is tsc_temp_dir\TVP_projects<process ID>.xml. A stale copy is deleted
            ' first, so its presence after the run means this run wrote it.
            outputfilename = outputfilename & System.IO.Path.DirectorySeparatorChar & "TVP_projects"
            outputfilename = outputfilename & ProcID.ToString
            outputfilename = outputfilename & ".xml"

            Dim command_line As String
            Dim command_lineD As String
            command_line = ""
            command_line = command_line & "/C """""
            command_line = command_line & ts_inst_bin
            command_line = command_line & UploadTdpToServer
            command_line = command_line & """ getprojects """
            command_line = command_line & TS_TDP_ServerUrl

            command_lineD = command_line

            If TS_TDP_UserEmail <> "" Then
                command_lineD = command_lineD & """ """
                command_lineD = command_lineD & TS_TDP_UserEmail
                command_line = command_line & """ """
                command_line = command_line & TS_TDP_UserEmail
            End If
            If TS_TDP_UserPassword <> "" Then
                command_lineD = command_lineD & """ """
                command_lineD = command_lineD & "********"
                command_line = command_line & """ """
                command_line = command_line & TS_TDP_UserPassword
            End If
            ' The getprojects command ends with /CanWriteOnly true inside the outer quotes; the
            ' other two fetchers end with just the closing quotes.
            command_lineD = command_lineD & """" + " /SaveAsFile " + """"
            command_lineD = command_lineD & outputfilename
            command_lineD = command_lineD & """ /CanWriteOnly true"""
            command_line = command_line & """" + " /SaveAsFile " + """"
            command_line = command_line & outputfilename
            command_line = command_line & """ /CanWriteOnly true"""

            If System.IO.File.Exists(outputfilename) Then
                Call System.IO.File.Delete(outputfilename)
            End If


            Call TSC_UploadTdpToServer_diagnostic_file_write("", "command_line: " & command_lineD)
            If diagnostic_file_open = 1 Then
                Call diagnostic_file.Flush()
            End If

            Dim theProc As New Process
            Try
                theProc.StartInfo.UseShellExecute = False
                theProc.StartInfo.FileName = "cmd.exe"
                theProc.StartInfo.Arguments = command_line
                theProc.StartInfo.WorkingDirectory = ts_inst_bin
                theProc.Start()
                theProc.WaitForExit()
                Call TSC_UploadTdpToServer_diagnostic_file_write("", "GetProjects_TDP WaitForExit")
                If diagnostic_file_open = 1 Then
                    Call diagnostic_file.Flush()
                End If

                If System.IO.File.Exists(outputfilename) Then
                    Dim doc As XmlDocument = New XmlDocument()
                    Dim nodes As XmlNodeList

                    Using fs As FileStream = New FileStream(outputfilename, FileMode.Open, FileAccess.Read)
                        doc.Load(fs)
                        ' Each Project element's Id, Name and Description children are read by
                        ' name and trimmed, with missing ones left empty.
                        nodes = doc.GetElementsByTagName("Project")
                        Dim i As Integer
                        Dim j As Integer
                        Dim Id As String
                        Dim Name As String
                        Dim Description As String

                        For i = 0 To nodes.Count - 1
                            Id = ""
                            Name = ""
                            Description = ""
                            For j = 0 To nodes.Item(i).ChildNodes.Count - 1
                                If (nodes.Item(i).ChildNodes.Item(j).Name = "Id") Then
                                    Id = nodes.Item(i).ChildNodes.Item(j).InnerText.Trim()
                                End If
                                If (nodes.Item(i).ChildNodes.Item(j).Name = "Name") Then
                                    Name = nodes.Item(i).ChildNodes.Item(j).InnerText.Trim()
                                End If
                                If (nodes.Item(i).ChildNodes.Item(j).Name = "Description") Then
                                    Description = nodes.Item(i).ChildNodes.Item(j).InnerText.Trim()
                                End If
                            Next

                            ' The first pass adds only the first project named Common and stops,
                            ' so it sits at index 0, matching TS_TDP_ProjectDefId. The second pass
                            ' adds every other project that has both an ID and a name.
                            If Id <> "" And Name = "Common" Then
                                TS_TDP_ProjectDefId = 0
                                UserTDPage.TS_TDP_ProjectID.Add(Id)
                                UserTDPage.TS_TDP_ProjectName.Add(Name)
                                ' InnerText already decodes one level of entities, so these
                                ' replacements undo a second level. &amp;amp; comes last so that
                                ' an & it produces is not decoded again. For example,
                                ' Part&amp;#39;s becomes Part's.
                                Description = Description.Replace("&#39;", "'")
                                Description = Description.Replace("&amp;#39;", "'")
                                Description = Description.Replace("&amp;quot;", Chr(34))
                                Description = Description.Replace("&amp;lt;", "<")
                                Description = Description.Replace("&amp;gt;", ">")
                                Description = Description.Replace("&amp;amp;", "&")
                                UserTDPage.TS_TDP_ProjectDescription.Add(Description)
                                Exit For
                            End If
                        Next



                        For i = 0 To nodes.Count - 1
                            Id = ""
                            Name = ""
                            Description = ""
                            For j = 0 To nodes.Item(i).ChildNodes.Count - 1
                                If (nodes.Item(i).ChildNodes.Item(j).Name = "Id") Then
                                    Id = nodes.Item(i).ChildNodes.Item(j).InnerText.Trim()
                                End If
                                If (nodes.Item(i).ChildNodes.Item(j).Name = "Name") Then
                                    Name = nodes.Item(i).ChildNodes.Item(j).InnerText.Trim()
                                End If
                                If (nodes.Item(i).ChildNodes.Item(j).Name = "Description") Then
                                    Description = nodes.Item(i).ChildNodes.Item(j).InnerText.Trim()
                                End If
                            Next

                            If Id <> "" And Name <> "" And Name <> "Common" Then
                                UserTDPage.TS_TDP_ProjectID.Add(Id)
                                UserTDPage.TS_TDP_ProjectName.Add(Name)
                                Description = Description.Replace("&#39;", "'")
                                Description = Description.Replace("&amp;#39;", "'")
                                Description = Description.Replace("&amp;quot;", Chr(34))
                                Description = Description.Replace("&amp;lt;", "<")
                                Description = Description.Replace("&amp;gt;", ">")
                                Description = Description.Replace("&amp;amp;", "&")
                                UserTDPage.TS_TDP_ProjectDescription.Add(Description)
                            End If
                        Next
                    End Using
                    System.IO.File.Delete(outputfilename)
                Else

                    ' Without a list file, and also in the Catch, Common and Self are added so the
                    ' page still has choices.
                    UserTDPage.TS_TDP_ProjectID.Add("Common")
                    UserTDPage.TS_TDP_ProjectName.Add("Common")
                    UserTDPage.TS_TDP_ProjectDescription.Add("Common")

                    UserTDPage.TS_TDP_ProjectID.Add("Self")
                    UserTDPage.TS_TDP_ProjectName.Add("Self")
                    UserTDPage.TS_TDP_ProjectDescription.Add("Self")
                    Call iSwApp.SendMsgToUser2("Unable to get List of Configs please check URL, User Email & Password", CInt(swMessageBoxIcon_e.swMbWarning), CInt(swMessageBoxBtn_e.swMbOk))
                End If
            Catch ex As Exception
                UserTDPage.TS_TDP_ProjectID.Add("Common")
                UserTDPage.TS_TDP_ProjectName.Add("Common")
                UserTDPage.TS_TDP_ProjectDescription.Add("Common")

                UserTDPage.TS_TDP_ProjectID.Add("Self")
                UserTDPage.TS_TDP_ProjectName.Add("Self")
                UserTDPage.TS_TDP_ProjectDescription.Add("Self")
                Call iSwApp.SendMsgToUser2("createtdp " & theProc.StartInfo.WorkingDirectory & theProc.StartInfo.FileName & " - " & ex.Message, CInt(swMessageBoxIcon_e.swMbWarning), CInt(swMessageBoxBtn_e.swMbOk))
            End Try

        End If

    End Function

    ''' <summary>
    ''' Same pattern as GetProjects_TDP for TpmProcess elements, in one pass that keeps the server's
    ''' order. The Default fallback entry is added only when no list file appears; the Catch adds
    ''' none.
    ''' </summary>
    Public Function GetConfigs_TDP() As Boolean
        UserTDPage.TS_TDP_ConfigID.Clear()
        UserTDPage.TS_TDP_ConfigName.Clear()
        UserTDPage.TS_TDP_ConfigDescription.Clear()
        If (TS_TDP_UserEmail <> "" And TS_TDP_UserPassword <> "") Or (TS_TDP_UserEmail = "" And TS_TDP_UserPassword = "") Then

            Dim outputfilename As String
            outputfilename = tsc_temp_dir
            outputfilename = outputfilename & System.IO.Path.DirectorySeparatorChar & "TVP_configs"
            outputfilename = outputfilename & ProcID.ToString
            outputfilename = outputfilename & ".xml"

            Dim command_line As String
            Dim command_lineD As String
            command_line = ""
            command_line = command_line & "/C """""
            command_line = command_line & ts_inst_bin
            command_line = command_line & UploadTdpToServer
            command_line = command_line & """ getconfigs """
            command_line = command_line & TS_TDP_ServerUrl

            command_lineD = command_line

            If TS_TDP_UserEmail <> "" Then
                command_lineD = command_lineD & """ """
                command_lineD = command_lineD & TS_TDP_UserEmail
                command_line = command_line & """ """
                command_line = command_line & TS_TDP_UserEmail
            End If
            If TS_TDP_UserPassword <> "" Then
                command_lineD = command_lineD & """ """
                command_lineD = command_lineD & "********"
                command_line = command_line & """ """
                command_line = command_line & TS_TDP_UserPassword
            End If
            command_lineD = command_lineD & """" + " /SaveAsFile " + """"
            command_lineD = command_lineD & outputfilename
            command_lineD = command_lineD & """"""
            command_line = command_line & """" + " /SaveAsFile " + """"
            command_line = command_line & outputfilename
            command_line = command_line & """"""

            If System.IO.File.Exists(outputfilename) Then
                Call System.IO.File.Delete(outputfilename)
            End If

            Call TSC_UploadTdpToServer_diagnostic_file_write("", "command_line: " & command_lineD)
            If diagnostic_file_open = 1 Then
                Call diagnostic_file.Flush()
            End If

            Dim theProc As New Process
            Try
                theProc.StartInfo.UseShellExecute = False
                theProc.StartInfo.FileName = "cmd.exe"
                theProc.StartInfo.Arguments = command_line
                theProc.StartInfo.WorkingDirectory = ts_inst_bin
                theProc.Start()
                theProc.WaitForExit()
                Call TSC_UploadTdpToServer_diagnostic_file_write("", "GetConfigs_TDP WaitForExit")
                If diagnostic_file_open = 1 Then
                    Call diagnostic_file.Flush()
                End If

                If System.IO.File.Exists(outputfilename) Then
                    Dim doc As XmlDocument = New XmlDocument()
                    Dim nodes As XmlNodeList

                    Using fs As FileStream = New FileStream(outputfilename, FileMode.Open, FileAccess.Read)
                        doc.Load(fs)
                        nodes = doc.GetElementsByTagName("TpmProcess")
                        Dim i As Integer
                        Dim j As Integer
                        Dim Id As String
                        Dim Name As String
                        Dim Description As String

                        For i = 0 To nodes.Count - 1
                            Id = ""
                            Name = ""
                            Description = ""
                            For j = 0 To nodes.Item(i).ChildNodes.Count - 1
                                If (nodes.Item(i).ChildNodes.Item(j).Name = "Id") Then
                                    Id = nodes.Item(i).ChildNodes.Item(j).InnerText.Trim()
                                End If
                                If (nodes.Item(i).ChildNodes.Item(j).Name = "Name") Then
                                    Name = nodes.Item(i).ChildNodes.Item(j).InnerText.Trim()
                                End If
                                If (nodes.Item(i).ChildNodes.Item(j).Name = "Description") Then
                                    Description = nodes.Item(i).ChildNodes.Item(j).InnerText.Trim()
                                End If

                            Next
                            If Id <> "" And Name <> "" Then
                                If Name = "Default" Then
                                    ' Records the node position i of the entry named Default,
                                    ' converted to a string.
                                    TS_TDP_ConfigDefId = i
                                End If
                                UserTDPage.TS_TDP_ConfigID.Add(Id)
                                UserTDPage.TS_TDP_ConfigName.Add(Name)
                                Description = Description.Replace("&#39;", "'")
                                Description = Description.Replace("&amp;#39;", "'")
                                Description = Description.Replace("&amp;quot;", Chr(34))
                                Description = Description.Replace("&amp;lt;", "<")
                                Description = Description.Replace("&amp;gt;", ">")
                                Description = Description.Replace("&amp;amp;", "&")
                                UserTDPage.TS_TDP_ConfigDescription.Add(Description)
                            End If
                        Next
                    End Using
                    System.IO.File.Delete(outputfilename)
                Else
                    UserTDPage.TS_TDP_ConfigID.Add("Default")
                    UserTDPage.TS_TDP_ConfigName.Add("Default")
                    UserTDPage.TS_TDP_ConfigDescription.Add("Default")
                    Call iSwApp.SendMsgToUser2("Unable to get List of configs please check URL, User Email & Password", CInt(swMessageBoxIcon_e.swMbWarning), CInt(swMessageBoxBtn_e.swMbOk))
                End If
            Catch ex As Exception
                Call iSwApp.SendMsgToUser2("createtdp " & theProc.StartInfo.WorkingDirectory & theProc.StartInfo.FileName & " - " & ex.Message, CInt(swMessageBoxIcon_e.swMbWarning), CInt(swMessageBoxBtn_e.swMbOk))
            End Try
        End If

    End Function

    ''' <summary>
    ''' Collects the Name of each Format element into TS_TDP_OutputTypesName. Unlike the other
    ''' fetchers, it adds no fallback entry when the list cannot be fetched.
    ''' </summary>
    Public Function GetOutputTypes_TDP() As Boolean
        UserTDPage.TS_TDP_OutputTypesName.Clear()
        If (TS_TDP_UserEmail <> "" And TS_TDP_UserPassword <> "") Or (TS_TDP_UserEmail = "" And TS_TDP_UserPassword = "") Then

            Dim outputfilename As String
            outputfilename = tsc_temp_dir
            outputfilename = outputfilename & System.IO.Path.DirectorySeparatorChar & "TVP_outputTypes"
            outputfilename = outputfilename & ProcID.ToString
            outputfilename = outputfilename & ".xml"

            Dim command_line As String
            Dim command_lineD As String
            command_line = ""
            command_line = command_line & "/C """""
            command_line = command_line & ts_inst_bin
            command_line = command_line & UploadTdpToServer
            command_line = command_line & """ getformats """
            command_line = command_line & TS_TDP_ServerUrl

            command_lineD = command_line

            If TS_TDP_UserEmail <> "" Then
                command_lineD = command_lineD & """ """
                command_lineD = command_lineD & TS_TDP_UserEmail
                command_line = command_line & """ """
                command_line = command_line & TS_TDP_UserEmail
            End If
            If TS_TDP_UserPassword <> "" Then
                command_lineD = command_lineD & """ """
                command_lineD = command_lineD & "********"
                command_line = command_line & """ """
                command_line = command_line & TS_TDP_UserPassword
            End If
            command_lineD = command_lineD & """" + " /SaveAsFile " + """"
            command_lineD = command_lineD & outputfilename
            command_lineD = command_lineD & """"""
            command_line = command_line & """" + " /SaveAsFile " + """"
            command_line = command_line & outputfilename
            command_line = command_line & """"""

            If System.IO.File.Exists(outputfilename) Then
                Call System.IO.File.Delete(outputfilename)
            End If

            Call TSC_UploadTdpToServer_diagnostic_file_write("", "command_line: " & command_lineD)
            If diagnostic_file_open = 1 Then
                Call diagnostic_file.Flush()
            End If

            Dim theProc As New Process
            Try
                theProc.StartInfo.UseShellExecute = False
                theProc.StartInfo.FileName = "cmd.exe"
                theProc.StartInfo.Arguments = command_line
                theProc.StartInfo.WorkingDirectory = ts_inst_bin
                theProc.Start()
                theProc.WaitForExit()
                Call TSC_UploadTdpToServer_diagnostic_file_write("", "GetoutputTypes_TDP WaitForExit")

                If diagnostic_file_open = 1 Then
                    Call diagnostic_file.Flush()
                End If

                If System.IO.File.Exists(outputfilename) Then
                    Dim doc As XmlDocument = New XmlDocument()
                    Dim nodes As XmlNodeList

                    Using fs As FileStream = New FileStream(outputfilename, FileMode.Open, FileAccess.Read)
                        doc.Load(fs)
                        nodes = doc.GetElementsByTagName("Format")
                        Dim i As Integer
                        Dim j As Integer
                        Dim Name As String

                        For i = 0 To nodes.Count - 1
                            Name = ""
                            For j = 0 To nodes.Item(i).ChildNodes.Count - 1
                                If (nodes.Item(i).ChildNodes.Item(j).Name = "Name") Then
                                    Name = nodes.Item(i).ChildNodes.Item(j).InnerText.Trim()
                                End If
                            Next
                            If Name <> "" Then
                                UserTDPage.TS_TDP_OutputTypesName.Add(Name)
                            End If
                        Next
                    End Using
                    System.IO.File.Delete(outputfilename)
                Else
                    Call iSwApp.SendMsgToUser2("Unable to get List of Output Types please check URL, User Email & Password", CInt(swMessageBoxIcon_e.swMbWarning), CInt(swMessageBoxBtn_e.swMbOk))
                End If
            Catch ex As Exception
                Call iSwApp.SendMsgToUser2("createtdp " & theProc.StartInfo.WorkingDirectory & theProc.StartInfo.FileName & " - " & ex.Message, CInt(swMessageBoxIcon_e.swMbWarning), CInt(swMessageBoxBtn_e.swMbOk))
            End Try


        End If
    End Function


#End Region


#Region "UserControl Callbacks"
    ''' <summary>
    ''' Hooks application events, then gives each document that is already open a handler.
    ''' </summary>
    Public Sub AttachEventHandlers()
        AttachSWEvents()
        'Listen for events on all currently open docs
        AttachEventsToAllDocuments()
    End Sub

    Public Sub DetachEventHandlers()
        DetachSWEvents()
        'Close events on all currently open docs
        Dim numKeys As Integer
        numKeys = openDocs.Count
        Dim ModelEventHandler As DocumentEventHandler
        Dim key As ModelDoc2


        ' Keys are copied to an array first, so the loop does not enumerate the Hashtable itself
        ' while handlers detach.
        If numKeys > 0 Then
            Dim vKeys(numKeys - 1) As Object
            openDocs.Keys.CopyTo(vKeys, 0)
            For Each key In vKeys
                ModelEventHandler = openDocs.Item(key)
                ModelEventHandler.DetachEventHandlers()
                key = Nothing
            Next
        End If
    End Sub

    Public Sub AttachEventsToAllDocuments()
        Dim modDoc As ModelDoc2
        Dim ModelEventHandler As DocumentEventHandler

        ' Walks the open documents with GetFirstDocument and GetNext. A document without a handler
        ' gets one, and one that has a handler reconnects its model views.
        modDoc = CType(iSwApp.GetFirstDocument(), ModelDoc2)
        While Not modDoc Is Nothing
            If Not openDocs.Contains(modDoc) Then
                AttachModelDocEventHandler(modDoc)
            Else
                ModelEventHandler = openDocs.Item(modDoc)
                If Not ModelEventHandler Is Nothing Then
                    ModelEventHandler.ConnectModelViews()
                End If
            End If
            modDoc = CType(modDoc.GetNext(), ModelDoc2)
        End While
    End Sub

    Public Function AttachModelDocEventHandler(ByVal modDoc As ModelDoc2) As Boolean
        If modDoc Is Nothing Then
            AttachModelDocEventHandler = False
            Exit Function
        End If
        Dim ModelEventHandler As DocumentEventHandler = Nothing

        If Not openDocs.Contains(modDoc) Then
            ' Only parts, assemblies and drawings get a handler; any other type leaves
            ' ModelEventHandler Nothing, and the Init call raises a NullReferenceException.
            Select Case modDoc.GetType
                Case CInt(swDocumentTypes_e.swDocPART)
                    ModelEventHandler = New PartEventHandler()
                Case CInt(swDocumentTypes_e.swDocASSEMBLY)
                    ModelEventHandler = New AssemblyEventHandler()
                Case CInt(swDocumentTypes_e.swDocDRAWING)
                    ModelEventHandler = New DrawingEventHandler()
            End Select
            ModelEventHandler.Init(iSwApp, Me, modDoc)
            ModelEventHandler.AttachEventHandlers()
            openDocs.Add(modDoc, ModelEventHandler)
        End If
    End Function

    Public Sub DetachModelEventHandler(ByVal modDoc As ModelDoc2)
        ' Removes the table entry only; it does not call the handler's DetachEventHandlers.
        Dim ModelEventHandler As DocumentEventHandler = openDocs.Item(modDoc)
        openDocs.Remove(modDoc)
        modDoc = Nothing
        ModelEventHandler = Nothing
    End Sub

    ''' <summary>
    ''' These notifications return 0. Only the new-file and file-open ones do work, re-running
    ''' AttachEventsToAllDocuments so newly opened documents get handlers.
    ''' </summary>
    Public Function SldWorks_ActiveDocChangeNotify() As Integer
        SldWorks_ActiveDocChangeNotify = 0
    End Function
    Public Function SldWorks_DocumentLoadNotify2(ByVal docTitle As String, ByVal docPath As String) As Integer
        SldWorks_DocumentLoadNotify2 = 0
    End Function
    Public Function SldWorks_FileNewNotify2(ByVal newDoc As Object, ByVal doctype As Integer, ByVal templateName As String) As Integer

        AttachEventsToAllDocuments()

        SldWorks_FileNewNotify2 = 0
    End Function
    Public Function SldWorks_ActiveModelDocChangeNotify() As Integer
        SldWorks_ActiveModelDocChangeNotify = 0
    End Function
    Public Function SldWorks_FileOpenPostNotify(ByVal FileName As String) As Integer
        AttachEventsToAllDocuments()
        SldWorks_FileOpenPostNotify = 0
    End Function
#End Region

#Region "Menu Callbacks"
    ''' <summary>
    '''  Command callback implementation for the each command in Tools menu.
    ''' </summary>
    Public Sub ShowTDP()
        ' Refreshes the lists from the server before SetDefaults and Show, so the page opens with
        ' current projects, configs and output types.
        If ppage IsNot Nothing Then
            Call TSC_UploadTdpToServer_GetProjectsAndConfigs()
            ppage.SetDefaults()
            ppage.Show()
        End If
    End Sub
#End Region

#Region "Menu Enable Callbacks"
    ''' <summary>
    '''  This function is a callback that is used to determine whether the menu item is active or disabled.
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function TMPEnable() As Integer

        ' 0 disables the command and 1 enables it, so it is available only while a document is
        ' open.
        If iSwApp.ActiveDoc Is Nothing Then
            TMPEnable = 0
        Else
            TMPEnable = 1
        End If

    End Function

#End Region

    ''' <summary>
    ''' Tries the environment variable first. If that is empty and ts_inst is known, it looks for a
    ''' line naming the variable in ts_inst\ts_env.bat. For names containing Password, any non-empty
    ''' value is masked as ******** in both log lines.
    ''' </summary>
    Public Function get_TSENV_var(ByVal variable As String) As String
        Dim fileReaderString As String
        Dim fileReader As String
        Dim Strglen As Integer
        Dim LineStartPosn As Integer
        Dim StartPos As Integer
        Dim CRLF As String
        Dim EqualText As String
        Dim PartEndPosn As Integer
        Dim PartStPosn As Integer
        Dim RemPosn As Integer
        Dim RemFlag As Integer
        Dim logValue As String

        get_TSENV_var = System.Environment.GetEnvironmentVariable(variable)
        logValue = get_TSENV_var
        If InStr(variable, "Password", CompareMethod.Text) > 0 AndAlso Not String.IsNullOrEmpty(logValue) Then
            logValue = "********"
        End If
        Call TSC_UploadTdpToServer_diagnostic_file_write("Debug", "get_TSENV_var 1 " & variable & " : " & logValue)
        If get_TSENV_var = "" AndAlso ts_inst <> "" Then
            If System.IO.File.Exists(ts_inst & "\ts_env.bat") Then
                fileReader = My.Computer.FileSystem.ReadAllText(ts_inst & "\ts_env.bat")
                ' Shared and cleared after the first dump, so the whole file is logged at most
                ' once per process.
                If TS_TDP_DebugTS_ENV = 1 Then
                    Call TSC_UploadTdpToServer_diagnostic_file_write("Debug", "TS_INST " & ts_inst)
                    Call TSC_UploadTdpToServer_diagnostic_file_write("Debug", "fileReader " & fileReader)
                    TS_TDP_DebugTS_ENV = 0
                End If
                EqualText = "="
                CRLF = vbCrLf
                RemPosn = 0
                RemFlag = 0
                PartStPosn = 1
                Do
                    RemFlag = 0
                    ' Finds the next occurrence of the name, then the last CRLF before it (0 on
                    ' the first line). A rem, matched case-insensitively, between that line start
                    ' and the name marks the line as commented, and the search restarts one
                    ' character past the match.
                    PartStPosn = InStr(PartStPosn, fileReader, variable)
                    If PartStPosn > 0 Then
                        LineStartPosn = InStrRev(fileReader, CRLF, PartStPosn)
                        If LineStartPosn >= 0 Then
                            RemPosn = InStr(LineStartPosn + 1, fileReader, "rem", CompareMethod.Text)
                            If RemPosn > LineStartPosn And RemPosn < PartStPosn Then
                                'Commented out line, search further on.
                                RemFlag = 1
                                PartStPosn = PartStPosn + 1
                            Else
                                Exit Do
                            End If
                        Else
                            Exit Do
                        End If

                    Else
                        Exit Do
                    End If

                Loop Until RemFlag = 0

                If PartStPosn > 0 Then
                    Strglen = Len(fileReader)
                    ' The value runs from just after the first = that follows the name to the end
                    ' of that line. InStr is 1-based and Substring 0-based, so Substring(StartPos,
                    ' ...) starts one past the =. For set A=1, CRLF, set TS_X=abc, CRLF, the name
                    ' is at 14, = at 18 and CR at 22, so Substring(18, 3) gives abc.
                    StartPos = InStr(PartStPosn, fileReader, EqualText)
                    If StartPos > PartStPosn Then
                        'Search for end of Line
                        PartEndPosn = InStr(StartPos, fileReader, CRLF)
                        If PartEndPosn > StartPos Then
                            fileReaderString = fileReader.Substring(StartPos, PartEndPosn - StartPos - 1)
                        Else
                            ' On a last line without CRLF, the value runs to the end of the file.
                            PartEndPosn = Strglen
                            fileReaderString = fileReader.Substring(StartPos, PartEndPosn - StartPos)
                        End If
                        ' RTrim drops trailing spaces, while spaces just after the = are kept.
                        get_TSENV_var = RTrim(fileReaderString)
                    End If
                End If

            End If
        End If
        logValue = get_TSENV_var
        If InStr(variable, "Password", CompareMethod.Text) > 0 AndAlso Not String.IsNullOrEmpty(logValue) Then
            logValue = "********"
        End If
        Call TSC_UploadTdpToServer_diagnostic_file_write("Debug", "get_TSENV_var 1 " & variable & " : " & logValue)

    End Function

End Class
