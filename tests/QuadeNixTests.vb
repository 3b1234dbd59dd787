Imports System.IO.Compression
Imports QuadeNix
Imports SolidWorks.Interop.sldworks
Imports SolidWorks.Interop.swconst

''' <summary>
''' xUnit makes a new instance for every test, so each test gets its own Session, a server folder of
''' plain text files inside the session folder, and one add-in loaded after the Shared settings have
''' been reset.
''' </summary>
Public Class QuadeNixTests
    Private ReadOnly session As New Session
    Private ReadOnly sw As SldWorks = session.Sw
    ''' <summary>
    ''' This initializer reads session, so it relies on session being declared above it.
    ''' </summary>
    Private ReadOnly server As String = Path.Combine(session.Folder, "server")
    Private ReadOnly addin As SwAddin

    Public Sub New()
        session.File("server/users", "designer@example.com s3cret")
        ' Each project line is id|name|description. The page is expected to list Common first, so
        ' after sign-in index 2 is Pumps and gives project id 12.
        session.File("server/projects", "7|Gearbox|Gearbox redesign", "1|Common|Shared by all users", "12|Pumps|Pump family")
        ' Config index 1 is Markup, which gives config id 4 and the description Review with
        ' markup.
        session.File("server/configs", "3|Default|Default review", "4|Markup|Review with markup")
        session.File("server/formats", "STEP", "IGES", "PDF")
        ' The settings are reset before loading, so no value set by an earlier test reaches this
        ' add-in.
        StartNewHost()
        addin = Load(sw)
    End Sub

    ' The settings live in Shared fields: a new host process starts without them
    Private Shared Sub StartNewHost()
        SwAddin.TS_TDP_ServerUrl = Nothing
        SwAddin.TS_TDP_UserEmail = Nothing
        SwAddin.TS_TDP_UserPassword = Nothing
        SwAddin.TS_TDP_ProjectId = Nothing
        SwAddin.TS_TDP_ConfigId = Nothing
        SwAddin.TS_TDP_UploadType = Nothing
        SwAddin.TS_TDP_ConvType = Nothing
        SwAddin.TS_TDP_OutputTypes = Nothing
        SwAddin.TS_TDP_ReadMotion = 0
        SwAddin.TS_TDP_WaitForUpload = 0
        ' DeleteTDP and Copy start at 1 and every other setting starts empty or 0, as they would
        ' in a host process that has just started.
        SwAddin.TS_TDP_DeleteTDP = 1
        SwAddin.TS_TDP_Copy = 1
    End Sub

    ''' <summary>
    ''' This is also used to load a second add-in into another SldWorks, which stands for the host
    ''' being started again.
    ''' </summary>
    Private Shared Function Load(ByVal app As SldWorks) As SwAddin
        Dim loaded As New SwAddin
        loaded.ConnectToSW(app, 1)
        Return loaded
    End Function

    ''' <summary>
    ''' A document must be open, because otherwise the command is disabled. The file: URL points the
    ''' add-in at the server folder, and pressing Refresh fetches the lists.
    ''' </summary>
    Private Sub SignIn(ByVal email As String, ByVal password As String)
        sw.NewDocument(swDocumentTypes_e.swDocPART)
        sw.RunCommand(1)
        session.Page.EnterText(UserTDPage.TS_TDP_ServerUrl_TextID, "file:" & server)
        session.Page.EnterText(UserTDPage.TS_TDP_UserEmail_TextID, email)
        session.Page.EnterText(UserTDPage.TS_TDP_UserPassword_TextID, password)
        session.Page.Press(UserTDPage.TS_TDP_Refresh_ButtonID)
    End Sub

    <Fact>
    Public Sub LoadingAddsTheCommandFileTypesAndOptionsPage()
        Assert.Equal("DaltaRia", sw.CommandManagers(1).Groups.Single().Title)
        Assert.Equal("SW->DaltaRia Options", sw.CommandManagers(1).Groups.Single().Items.Single().Name)
        ' Save As tdp is registered for doc types 1 and 2 (part and assembly), and no Open item is
        ' registered.
        Assert.Equal({"tdp 1", "tdp 2"}, sw.FileTypes.Select(Function(t) t.Extension & " " & t.DocType))
        sw.NewDocument(swDocumentTypes_e.swDocASSEMBLY)
        sw.RunCommand(1)
        Assert.Equal("SW->NordvaleXR Options", session.Page.Title)
    End Sub

    <Fact>
    Public Sub OptionsAreEnabledOnlyWithADocument()
        Assert.Equal(0, sw.CommandEnabled(1))
        sw.NewDocument(swDocumentTypes_e.swDocPART)
        Assert.Equal(1, sw.CommandEnabled(1))
    End Sub

    <Fact>
    Public Sub ANewDocumentIsHandledUntilItCloses()
        ' Unlike the GalviRix test, a document made by NewDocument, with no file, is also tracked
        ' until CloseDoc.
        sw.NewDocument(swDocumentTypes_e.swDocASSEMBLY)
        Assert.Equal(1, addin.OpenDocumentsTable.Count)
        sw.CloseDoc()
        Assert.Equal(0, addin.OpenDocumentsTable.Count)
    End Sub

    <Fact>
    Public Sub UnloadingRemovesTheFileTypesAndCommand()
        Assert.Throws(Of ArgumentException)(Function() addin.DisconnectFromSW())
        Assert.Empty(sw.FileTypes)
        Assert.Empty(sw.CommandManagers(1).Groups)
    End Sub

    <Fact>
    Public Sub SigningInListsCommonFirstThenTheConfigsAndOutputTypes()
        sw.NewDocument(swDocumentTypes_e.swDocPART)
        sw.RunCommand(1)
        ' Before sign-in the project list is empty; the page is cancelled so that SignIn can open
        ' it again.
        Assert.Empty(UserTDPage.TS_TDP_Project_List.Items)
        session.Page.Close(False)

        SignIn("designer@example.com", "s3cret")
        Assert.Equal({"Common", "Gearbox", "Pumps", "designer@example.com"}, UserTDPage.TS_TDP_Project_List.Items)
        Assert.Equal("Shared by all users", UserTDPage.TS_TDP_Project_Text.Text)
        Assert.Equal({"Default", "Markup"}, UserTDPage.TS_TDP_Config_List.Items)
        Assert.Equal(0, UserTDPage.TS_TDP_Config_List.CurrentSelection)
        Assert.Equal({"STEP", "IGES", "PDF"}, UserTDPage.TS_TDP_OutputTypes_List.Items)
        ' The password box shows eight asterisks in place of what was typed.
        Assert.Equal("********", UserTDPage.TS_TDP_UserPassword_Text.Text)

        Dim log As String = Directory.GetFiles(session.InTemp(""), "theorem_diagnostic_*").Single()
        ' FileShare.ReadWrite lets the log be read even while another handle still has it open for
        ' writing.
        Using reader As New StreamReader(New FileStream(log, FileMode.Open, FileAccess.Read, FileShare.ReadWrite))
            Dim text As String = reader.ReadToEnd()
            ' The logged getconfigs command carries the masked password, and the real one must not
            ' appear anywhere in the log.
            Assert.Contains("getconfigs ""file:" & server & """ ""designer@example.com"" ""********""", text)
            Assert.DoesNotContain("s3cret", text)
        End Using
    End Sub

    <Fact>
    Public Sub SigningInWithoutPasswordListsNothingAndAWrongOneGivesTheFallbackLists()
        ' An empty password fetches nothing and shows no message.
        SignIn("designer@example.com", "")
        Assert.Empty(UserTDPage.TS_TDP_Project_List.Items)
        Assert.Empty(sw.Messages)

        session.Page.EnterText(UserTDPage.TS_TDP_UserPassword_TextID, "wrong")
        session.Page.Press(UserTDPage.TS_TDP_Refresh_ButtonID)
        ' A wrong password gives the message and the fallback lists: Common and Self as projects,
        ' Default as the only config, and no output types.
        Assert.Contains("Unable to get List of Configs please check URL, User Email & Password", sw.Messages)
        Assert.Equal({"Common", "Self"}, UserTDPage.TS_TDP_Project_List.Items)
        Assert.Equal({"Default"}, UserTDPage.TS_TDP_Config_List.Items)
        Assert.Empty(UserTDPage.TS_TDP_OutputTypes_List.Items)
    End Sub

    <Fact>
    Public Sub ThePagesChoicesAreSetSavedByOkAndReadByTheNextLoad()
        SignIn("designer@example.com", "s3cret")
        ' SelectItem takes a control id and an index: project 2 is Pumps (id 12) and config 1 is
        ' Markup (id 4).
        session.Page.SelectItem(UserTDPage.TS_TDP_Project_ListID, 2)
        session.Page.SelectItem(UserTDPage.TS_TDP_Config_ListID, 1)
        session.Page.SelectItem(UserTDPage.TS_TDP_OutputTypes_ListID, 0)
        session.Page.SelectItem(UserTDPage.TS_TDP_OutputTypes_ListID, 2)
        ' Each selected format is added with a space in front of it, so picking 0 and then 2 gives
        ' " STEP PDF". Select all gives all three in list order, and Clear gives an empty string.
        Assert.Equal(" STEP PDF", SwAddin.TS_TDP_OutputTypes)
        session.Page.Press(UserTDPage.TS_TDP_OutputTypesSelectAll_ButtonID)
        Assert.Equal(" STEP IGES PDF", SwAddin.TS_TDP_OutputTypes)
        session.Page.Press(UserTDPage.TS_TDP_OutputTypesClear_ButtonID)
        Assert.Equal("", SwAddin.TS_TDP_OutputTypes)
        session.Page.SelectItem(UserTDPage.TS_TDP_OutputTypes_ListID, 1)
        session.Page.SelectItem(UserTDPage.TS_TDP_UploadType_TextID, 2)
        session.Page.SelectItem(UserTDPage.TS_TDP_ConvType_TextID, 0)
        session.Page.Check(UserTDPage.ReadMotionbuttonID, True)
        session.Page.Check(UserTDPage.WaitForUploadbuttonID, True)
        ' The upload type index 2 is expected to give JT, and the conversion index 0 is expected
        ' to give GCO.
        Assert.Equal({"12", "4", " IGES", "JT", "GCO"}, {SwAddin.TS_TDP_ProjectId, SwAddin.TS_TDP_ConfigId, SwAddin.TS_TDP_OutputTypes, SwAddin.TS_TDP_UploadType, SwAddin.TS_TDP_ConvType})
        Assert.Equal({1, 1}, {SwAddin.TS_TDP_ReadMotion, SwAddin.TS_TDP_WaitForUpload})
        Assert.Equal("Review with markup", UserTDPage.TS_TDP_Config_Text.Text)
        ' OK writes the settings file, whose text must contain neither the password nor the server
        ' path in plain form.
        session.Page.Close(True)

        Dim saved As String = System.IO.File.ReadAllText(Path.Combine(session.Folder, "appdata", "theorem", "TSC_TDP_SolidWorks.config"))
        Assert.DoesNotContain("s3cret", saved)
        Assert.DoesNotContain(server, saved)
        ' The Shared fields are cleared, a new SldWorks is made and a new add-in is loaded;
        ' opening the page must read back the saved values and select the same project and config
        ' indexes.
        StartNewHost()
        Dim restarted As New SldWorks
        Load(restarted)
        restarted.NewDocument(swDocumentTypes_e.swDocPART)
        restarted.RunCommand(1)
        Assert.Equal({"file:" & server, "designer@example.com", "s3cret", "12", "4"}, {SwAddin.TS_TDP_ServerUrl, SwAddin.TS_TDP_UserEmail, SwAddin.TS_TDP_UserPassword, SwAddin.TS_TDP_ProjectId, SwAddin.TS_TDP_ConfigId})
        Assert.Equal(2, UserTDPage.TS_TDP_Project_List.CurrentSelection)
        Assert.Equal(1, UserTDPage.TS_TDP_Config_List.CurrentSelection)
    End Sub

    <Fact>
    Public Sub SavedSettingsOfOnlyServerAndSignInAreRead()
        Dim encryptor As New Simple3Des("TSC_TDP_SolidWorks")
        ' Each line of the file is encrypted on its own: server URL, email and password. A file
        ' holding only these lines must load them and leave ProjectId as Nothing.
        session.File("appdata/theorem/TSC_TDP_SolidWorks.config", encryptor.EncryptData("file:" & server), encryptor.EncryptData("designer@example.com"), encryptor.EncryptData("s3cret"))
        StartNewHost()
        Load(New SldWorks)
        Assert.Equal({"file:" & server, "designer@example.com", "s3cret", Nothing}, {SwAddin.TS_TDP_ServerUrl, SwAddin.TS_TDP_UserEmail, SwAddin.TS_TDP_UserPassword, SwAddin.TS_TDP_ProjectId})
    End Sub

    <Fact>
    Public Sub DeleteTdpAndCopyAppearWithTscDebugAndSetTheirOwnSettings()
        ' TSC_DEBUG is read from the process environment, so it is set only for this test and
        ' removed in Finally so that no later test sees it.
        Environment.SetEnvironmentVariable("TSC_DEBUG", "1")
        Try
            Dim debugSw As New SldWorks
            Load(debugSw)
            debugSw.NewDocument(swDocumentTypes_e.swDocPART)
            debugSw.RunCommand(1)
            debugSw.ActivePage.Check(UserTDPage.DeleteTDPbuttonID, False)
            debugSw.ActivePage.Check(UserTDPage.WaitForUploadbuttonID, True)
            ' Each check box changes only its own setting: DeleteTDP goes to 0 while Copy keeps
            ' its starting 1.
            Assert.Equal({0, 1, 1}, {SwAddin.TS_TDP_DeleteTDP, SwAddin.TS_TDP_Copy, SwAddin.TS_TDP_WaitForUpload})
            debugSw.ActivePage.Check(UserTDPage.CopybuttonID, False)
            Assert.Equal({0, 0, 1}, {SwAddin.TS_TDP_DeleteTDP, SwAddin.TS_TDP_Copy, SwAddin.TS_TDP_WaitForUpload})
        Finally
            Environment.SetEnvironmentVariable("TSC_DEBUG", Nothing)
        End Try
    End Sub

    ''' <summary>Saves the assembly as TDP with Read motion and Wait for Upload and gives the
    ''' entries of the package that reached the server's Common project.</summary>
    Private Function SaveAsTdp(ByVal uploadType As String) As String()
        ' The settings are set directly instead of through the page. No project is set, so the
        ' package is expected under the server's Common uploads.
        SwAddin.TS_TDP_ServerUrl = "file:" & server
        SwAddin.TS_TDP_UserEmail = "designer@example.com"
        SwAddin.TS_TDP_UserPassword = "s3cret"
        SwAddin.TS_TDP_UploadType = uploadType
        SwAddin.TS_TDP_ReadMotion = 1
        SwAddin.TS_TDP_WaitForUpload = 1
        sw.Open(session.Assembly())
        Dim tdp As String = Path.Combine(session.Folder, "out", "top.tdp")
        sw.SaveAs(tdp)
        Assert.Contains("uploadtdp " & tdp & " - Successful", sw.Messages)
        ' The two booleans must agree: with DeleteTDP 1 the out folder ends up empty, and with
        ' DeleteTDP 0 it keeps entries.
        Assert.Equal(SwAddin.TS_TDP_DeleteTDP = 1, Directory.GetFileSystemEntries(Path.Combine(session.Folder, "out")).Length = 0)
        Using package As ZipArchive = ZipFile.OpenRead(Path.Combine(server, "uploads", "Common", "top.tdp"))
            ' The names are sorted so that the expected arrays do not depend on the order of
            ' entries in the zip.
            Return package.Entries.Select(Function(e) e.FullName).OrderBy(Function(n) n).ToArray()
        End Using
    End Function

    <Fact>
    Public Sub SaveAsTdpOfTheSourceUploadsTheCopiedModelAndEveryComponent()
        ' A SOURCE upload is expected to hold the copied top assembly under a new name together
        ' with every part and sub-assembly.
        Assert.Equal({"bolt.sldprt", "hinge.SLDASM", "pin.sldprt", "plate.sldprt", "topAssy_Top.SLDASM"}, SaveAsTdp("SOURCE"))
    End Sub

    <Fact>
    Public Sub SaveAsTdpOfTheIntermediateUploadsTheViewerFileReadWithMotion()
        Assert.Equal({"Top.vwr"}, SaveAsTdp("INTERMEDIATE"))
        Using package As ZipArchive = ZipFile.OpenRead(Path.Combine(server, "uploads", "Common", "top.tdp"))
            ' With ReadMotion at 1, the first line of the viewer file must mention read_motion.
            Assert.Contains("read_motion", New StreamReader(package.Entries.Single().Open()).ReadLine())
        End Using
    End Sub

    <Fact>
    Public Sub SaveAsTdpOfJtUploadsTheJtAndSaysThereAreNoMotionStudies()
        Assert.Equal({"Top.jt"}, SaveAsTdp("JT"))
        Assert.Contains("No motion studies", sw.Messages)
    End Sub

    <Fact>
    Public Sub WithDeleteTdpOffTheUploadKeepsThePackageAndFolders()
        SwAddin.TS_TDP_DeleteTDP = 0
        Assert.Equal({"Top.vwr"}, SaveAsTdp("INTERMEDIATE"))
        ' With DeleteTDP at 0, the out folder keeps the package, its folder and the intermediate
        ' data folder.
        Assert.Equal({"top", "top.tdp", "top_IntermediateData"}, Directory.GetFileSystemEntries(Path.Combine(session.Folder, "out")).Select(Function(e) Path.GetFileName(e)).OrderBy(Function(n) n))
    End Sub

    <Fact>
    Public Sub ANewDocumentIsNotSavedAsTdp()
        sw.NewDocument(swDocumentTypes_e.swDocPART)
        sw.SaveAs(Path.Combine(session.Folder, "new.tdp"))
        Assert.Contains("A brand new document cannot be converted, please save first.", sw.Messages)
        ' A new document has no path, so nothing is converted and no output folder named after it
        ' is made.
        Assert.False(Directory.Exists(Path.Combine(session.Folder, "new")))
    End Sub

    <Fact>
    Public Sub ParseFilenameKeepsTheFirstHalfOfTheRepeatedExtensions()
        Dim name As String = "/out/Model.TDP.tdp"
        ' ParseFilename changes its argument, so name holds the result. Model.TDP.tdp gives
        ' Model.tdp, and a.tdp.b.tdp.tdp gives a.tdp.
        addin.ParseFilename(name)
        Assert.Equal("/out/Model.tdp", name)
        name = "/out/a.tdp.b.tdp.tdp"
        addin.ParseFilename(name)
        Assert.Equal("/out/a.tdp", name)
    End Sub

    <Fact>
    Public Sub TsEnvSkipsRemLinesReadsTheLastLineAndLetsTheEnvironmentWin()
        ' ts_env.bat sits two folders above the add-in's assembly. It is overwritten here and its
        ' old text is restored in Finally.
        Dim tsEnv As String = Path.Combine(Path.GetDirectoryName(Path.GetDirectoryName(GetType(SwAddin).Assembly.Location)), "ts_env.bat")
        Dim original As String = System.IO.File.ReadAllText(tsEnv)
        ' The rem line must be skipped. The last line has no line break after it and must still be
        ' read.
        System.IO.File.WriteAllText(tsEnv, "@echo off" & vbCrLf & "rem set TS_TDP_UploadType=JT" & vbCrLf & "set TS_TDP_UploadType=SOURCE" & vbCrLf & "set TS_TDP_DefaultFolder=Self")
        Environment.SetEnvironmentVariable("TS_TDP_ConvType", "GCO")
        Try
            Assert.Equal("SOURCE", addin.get_TSENV_var("TS_TDP_UploadType"))
            Assert.Equal("Self", addin.get_TSENV_var("TS_TDP_DefaultFolder"))
            ' TS_TDP_ConvType is not in the file, so its value must come from the process
            ' environment.
            Assert.Equal("GCO", addin.get_TSENV_var("TS_TDP_ConvType"))
        Finally
            System.IO.File.WriteAllText(tsEnv, original)
            Environment.SetEnvironmentVariable("TS_TDP_ConvType", Nothing)
        End Try
    End Sub
End Class
